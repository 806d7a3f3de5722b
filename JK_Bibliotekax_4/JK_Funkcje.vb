Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public Module JK_Module1
    ''' <summary>The settings that the program registers.</summary>
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

    ''' <summary>A date as a shop export writes it ("2024-05-01 12:34:56", "2024-05-01"), else as the current culture writes it; Nothing for text that is no date.</summary>
    Public Function JK_Data_Parse(Tekst As String) As Date?
        Dim Wynik As Date
        If Date.TryParse(Tekst, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, Wynik) OrElse Date.TryParse(Tekst, Wynik) Then Return Wynik
        Return Nothing
    End Function

    ''' <summary>The text, ending with Znak.</summary>
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Tekst = If(Tekst, "")
        Return If(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ''' <summary>Mends UTF-8 text that was read as Windows-1250 ("Ä…" back to "ą"); any other text comes back as it was.</summary>
    Public Function JK_Konwertuj_Tekst_WIN_UTF8(Tekst As String) As String
        Try
            Dim Bajty = Encoding.GetEncoding(1250, EncoderFallback.ExceptionFallback, DecoderFallback.ExceptionFallback).GetBytes(Tekst)
            Return New UTF8Encoding(False, True).GetString(Bajty)
        Catch ex As Exception
            Return Tekst
        End Try
    End Function

    ''' <summary>Encodes a text one way (SHA-256), as Base64 or as hex; there is no decoder.</summary>
    Public Function JK_Kr(Tekst As String, Optional Base64 As Boolean = True) As String
        Using Sha As SHA256 = SHA256.Create()
            Dim Skrot = Sha.ComputeHash(Encoding.UTF8.GetBytes(If(Tekst, "")))
            Return If(Base64, Convert.ToBase64String(Skrot), BitConverter.ToString(Skrot).Replace("-", ""))
        End Using
    End Function

    ''' <summary>Does nothing: a place for a breakpoint.</summary>
    Public Sub oo()
    End Sub

    ''' <summary>Marks the start (wait cursor) and the end of a long operation.</summary>
    Public Sub JK_Powiedz(Optional Start As Boolean = True)
        Application.UseWaitCursor = Start
        Cursor.Current = If(Start, Cursors.WaitCursor, Cursors.Default)
    End Sub
End Module

Public Module JK_Reduktor_Pamieci
    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
End Module

Public Module Module_JK_Licencja
    ''' <summary>No licence can be had, so the program stays a demo: at most 5 documents a run.</summary>
    Public _Czy_Wersja_Demo As Boolean = True
End Module

''' <summary>Settings in the registry under the user's key of the running program.</summary>
Public Module JK_Rejestry
    Private ReadOnly Klucz As String = "Software\JK\" & If(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, "JK_Bibliotekax_4")

    ''' <summary>The saved value; an unsaved key reads as its registered default ("" when none).</summary>
    Public Function Rejestr_Odczytaj(Nazwa As String, Optional Komunikat_Bledu As Boolean = True) As Object
        Try
            Using _Klucz = Registry.CurrentUser.OpenSubKey(Klucz)
                Dim Wartosc = _Klucz?.GetValue(Nazwa)
                If Wartosc IsNot Nothing Then Return Wartosc.ToString
            End Using
        Catch ex As Exception
            If Komunikat_Bledu Then JK_Komunikat(_Tlo.Kolor_Czerwony, _Ikona.BLAD, "Błąd odczytu ustawienia", Nazwa & ": " & ex.Message)
        End Try
        Return If(MyApp_Par_Dodatkowe.Znajdz(Nazwa)?.Wartosc_Domyslna, "")
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As Object, Optional Komunikat_Bledu As Boolean = True)
        Try
            Using _Klucz = Registry.CurrentUser.CreateSubKey(Klucz)
                _Klucz.SetValue(Nazwa, CStr(Wartosc))
            End Using
        Catch ex As Exception
            If Komunikat_Bledu Then JK_Komunikat(_Tlo.Kolor_Czerwony, _Ikona.BLAD, "Błąd zapisu ustawienia", Nazwa & ": " & ex.Message)
        End Try
    End Sub
End Module

Public Module JK_NIP
    Private ReadOnly Kraje_UE As String() = {
        "AT;AUSTRIA", "BE;BELGIA;BELGIUM", "BG;BUŁGARIA;BULGARIA", "HR;CHORWACJA;CROATIA", "CY;CYPR;CYPRUS",
        "CZ;CZECHY;CZECHIA;CZECH REPUBLIC", "DK;DANIA;DENMARK", "EE;ESTONIA", "FI;FINLANDIA;FINLAND", "FR;FRANCJA;FRANCE",
        "GR;EL;GRECJA;GREECE", "ES;HISZPANIA;SPAIN", "NL;HOLANDIA;NIDERLANDY;NETHERLANDS", "IE;IRLANDIA;IRELAND",
        "LT;LITWA;LITHUANIA", "LU;LUKSEMBURG;LUXEMBOURG", "LV;ŁOTWA;LATVIA", "MT;MALTA", "DE;NIEMCY;GERMANY",
        "PL;POLSKA;POLAND", "PT;PORTUGALIA;PORTUGAL", "RO;RUMUNIA;ROMANIA", "SK;SŁOWACJA;SLOVAKIA",
        "SI;SŁOWENIA;SLOVENIA", "SE;SZWECJA;SWEDEN", "HU;WĘGRY;HUNGARY", "IT;WŁOCHY;ITALY"}

    ''' <summary>The ISO code of an EU country given by its code or its Polish or English name; "" for any other text.</summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(Kraj As String) As String
        Dim _Kraj = If(Kraj, "").Trim.ToUpper
        For Each Wiersz In Kraje_UE
            Dim Nazwy = Wiersz.Split(";"c)
            If Nazwy.Contains(_Kraj) Then Return Nazwy(0)
        Next
        Return ""
    End Function
End Module

Public Module JK_Funkcje_Graficzne
    Public Enum _Tlo
        Bez_Zmian
        Kolor_Czerwony
    End Enum

    Public Enum _Ikona
        BLAD
        Uwaga_Wykrzyknik_16x16
    End Enum
End Module

Public Module Module_Komunikat
    ''' <summary>Where _Bledy_Obsluga_Komunikatow_Catch sends an error.</summary>
    Public _Bledy_Do_Statusu As Boolean = False
    Public _Bledy_Do_Komunikatu As Boolean = True

    ''' <summary>A small modal window with a title, a text, a background and an icon.</summary>
    Public Sub JK_Komunikat(Optional _Tlo As _Tlo = _Tlo.Bez_Zmian, Optional _Ikona As _Ikona = _Ikona.Uwaga_Wykrzyknik_16x16, Optional Tytul As String = "", Optional Opis As String = "")
        Using Okno As New Form_Komunikat(_Tlo, _Ikona, Tytul, Opis)
            Okno.ShowDialog()
        End Using
    End Sub

    ''' <summary>An error: a line in the status window and/or a message, as the two switches say.</summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(Opis As String, ex As Exception, Optional _Tlo As _Tlo = _Tlo.Kolor_Czerwony, Optional _Ikona As _Ikona = _Ikona.BLAD)
        If _Bledy_Do_Statusu Then Form_Status_Dodaj_Opis(Opis & " " & ex.Message)
        If _Bledy_Do_Komunikatu Then JK_Komunikat(_Tlo, _Ikona, Form_Status_Bez_Znacznika(Opis), ex.Message)
    End Sub
End Module

Public Class Form_Komunikat
    Inherits Form

    Public Sub New(_Tlo As _Tlo, _Ikona As _Ikona, Tytul As String, Opis As String)
        Text = Tytul
        ClientSize = New Size(420, 150)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        If _Tlo = _Tlo.Kolor_Czerwony Then BackColor = Color.FromArgb(255, 205, 205)
        Dim Ikona As New PictureBox With {.Location = New Point(12, 12), .Size = New Size(32, 32),
            .Image = If(_Ikona = _Ikona.BLAD, SystemIcons.Error, SystemIcons.Exclamation).ToBitmap}
        Dim Tekst As New Label With {.Location = New Point(56, 12), .Size = New Size(352, 90), .Text = Opis}
        Dim OK As New Button With {.Text = "OK", .Location = New Point(333, 112), .DialogResult = DialogResult.OK}
        Controls.AddRange({Ikona, Tekst, OK})
        AcceptButton = OK
    End Sub
End Class

Public Module Module_LOG
    ''' <summary>Appends a dated line to the log file (Plik, else LOG_yyyyMMdd.txt) in the folder that the setting Klucz_Katalogu names (else the program's folder).</summary>
    Public Sub LOG_Zapisz_do_LOGu(Opis As String, Plik As String, Klucz_Katalogu As String)
        Dim Katalog = Rejestr_Odczytaj(Klucz_Katalogu, False).ToString.Trim
        If Katalog = "" Then Katalog = AppDomain.CurrentDomain.BaseDirectory
        If Plik = "" Then Plik = "LOG_" & Now.ToString("yyyyMMdd") & ".txt"
        IO.File.AppendAllText(IO.Path.Combine(Katalog, Plik), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Opis & Environment.NewLine)
    End Sub
End Module
