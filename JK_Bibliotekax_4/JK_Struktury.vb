' The settings list and the order structures that the program fills from a file and hands to the ERP module.
Namespace JK_Struktury

    ''' <summary>Every setting the program registers: name (also its registry key), default, group, kind and choices.</summary>
    Public Class MyApp_Par_Dodatkowe_Class

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                TextBox
                ComboBox
                TypBoolean
            End Enum

            Public Nazwa As String
            Public Wartosc_Domyslna As String
            Public Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Lista_Wartosci As String()
        End Class

        Public ReadOnly Lista As New List(Of Par_Dodatkowy)

        ''' <summary>Registers a setting; a name registered before keeps its first entry.</summary>
        Public Sub AddNew(Nazwa As String, Wartosc_Domyslna As String, Grupa As String,
                          Optional Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TextBox,
                          Optional Lista_Wartosci As String() = Nothing)
            If Znajdz(Nazwa) IsNot Nothing Then Return
            Lista.Add(New Par_Dodatkowy With {.Nazwa = Nazwa, .Wartosc_Domyslna = Wartosc_Domyslna, .Grupa = Grupa, .Typ = Typ, .Lista_Wartosci = Lista_Wartosci})
        End Sub

        Public Function Znajdz(Nazwa As String) As Par_Dodatkowy
            Return Lista.FirstOrDefault(Function(p) p.Nazwa = Nazwa)
        End Function
    End Class

    Public Class Atrybuty_Class
        Public Enum Atrybut_Typ
            Normalny
        End Enum

        Public Class Atrybut
            Public Typ As Atrybut_Typ
            Public Kod As String
            Public Wartosc As String
        End Class

        Public ReadOnly Atrybuty As New List(Of Atrybut)

        Public Sub DodajAtrybut(_Atrybut As Atrybut)
            Atrybuty.Add(_Atrybut)
        End Sub
    End Class

    ''' <summary>The orders read from one file. AddNew is an extension (Dokumenty_HA_Module), so it also starts an empty list.</summary>
    Public Class Dokumenty_HA_Class
        Public ReadOnly Dokumenty_HA As New List(Of Dokument_HA_Class)
    End Class

    Public Module Dokumenty_HA_Module
        ''' <summary>Adds the order; a list that is Nothing is created first.</summary>
        <Runtime.CompilerServices.Extension()>
        Public Sub AddNew(ByRef Dokumenty As Dokumenty_HA_Class, Dokument As Dokument_HA_Class)
            If Dokumenty Is Nothing Then Dokumenty = New Dokumenty_HA_Class
            Dokumenty.Dokumenty_HA.Add(Dokument)
        End Sub
    End Module

    ''' <summary>One order as read from a file.</summary>
    Public Class Dokument_HA_Class
        Public NumerPelny As String = ""
        Public NumerObcyDokumentu As String = ""
        Private _NumerIDObcegoDokumentu As String = ""
        Public Data_Dokumentu As Date
        Public Data_Operacji As Date
        Public Data_Wystawienia As Date
        Public Waluta As String = ""
        Public FormaPlat As String = ""
        Public StatusDokumentu As String = ""
        Public Opis As String = ""
        Public ReadOnly Atrybuty As New List(Of Atrybuty_Class.Atrybut)
        Public ReadOnly Pozycje As New List(Of Pozycja_HA)
        Public ReadOnly Platnik As New Platnik_HA
        Public ReadOnly Odbiorca As New Platnik_HA

        ''' <summary>The shop's ID of the order; an order read without one is known by its number.</summary>
        Public Property NumerIDObcegoDokumentu As String
            Get
                Return If(_NumerIDObcegoDokumentu = "", NumerPelny, _NumerIDObcegoDokumentu)
            End Get
            Set(value As String)
                _NumerIDObcegoDokumentu = If(value, "")
            End Set
        End Property

        Public Sub Atrybuty_AddNew(_Atrybut As Atrybuty_Class.Atrybut)
            Atrybuty.Add(_Atrybut)
        End Sub

        Public Sub DodajPozycje(_Pozycja As Pozycja_HA)
            Pozycje.Add(_Pozycja)
        End Sub

        Public Class Adres_HA
            Public Email As String = ""
            Public Telefon As String = ""
            Public Miasto As String = ""
            Public Ulica As String = ""
            Public KodPocztowy As String = ""
            Public Kraj As String = ""
        End Class

        ''' <summary>Payer or recipient.</summary>
        Public Class Platnik_HA
            ''' <summary>Length of one name line in the ERP.</summary>
            Public Const Dlugosc_Linii_Nazwy As Integer = 50
            Public Nazwa As String = ""
            Public Nazwa1 As String = ""
            Public Nazwa2 As String = ""
            Public Nazwa3 As String = ""
            Public Nip As String = ""
            Public NipKraj As String = ""
            Public ReadOnly Adres As New Adres_HA

            ''' <summary>Keeps the whole name in Nazwa and spreads it by words over Nazwa1-3, one line each.</summary>
            Public Sub Nazwa_rozbij_na_123(Tekst As String)
                Nazwa = If(Tekst, "").Trim
                Dim Linie As New List(Of String) From {""}
                For Each Slowo In Nazwa.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Do While Slowo.Length > Dlugosc_Linii_Nazwy
                        Linie.Add(Slowo.Substring(0, Dlugosc_Linii_Nazwy))
                        Slowo = Slowo.Substring(Dlugosc_Linii_Nazwy)
                    Loop
                    If Linie.Last = "" Then
                        Linie(Linie.Count - 1) = Slowo
                    ElseIf Linie.Last.Length + 1 + Slowo.Length <= Dlugosc_Linii_Nazwy Then
                        Linie(Linie.Count - 1) &= " " & Slowo
                    Else
                        Linie.Add(Slowo)
                    End If
                Next
                Linie.RemoveAll(Function(l) l = "")
                Linie.AddRange({"", "", ""})
                Nazwa1 = Linie(0)
                Nazwa2 = Linie(1)
                Nazwa3 = Linie(2)
            End Sub

            ''' <summary>"PL 123-456-78-90" gives Nip "1234567890" and NipKraj "PL"; a NIP without a country prefix leaves NipKraj empty.</summary>
            Public Sub NIP_rozbij_na_NIP_i_kraj(Tekst As String)
                Dim _Tekst = If(Tekst, "").Trim.ToUpper
                NipKraj = ""
                If _Tekst.Length > 2 AndAlso Char.IsLetter(_Tekst(0)) AndAlso Char.IsLetter(_Tekst(1)) Then
                    NipKraj = _Tekst.Substring(0, 2)
                    _Tekst = _Tekst.Substring(2)
                End If
                Nip = New String(_Tekst.Where(Function(z) Char.IsLetterOrDigit(z)).ToArray)
            End Sub
        End Class

        ''' <summary>One item of an order. StawkaVAT below 0 means the product's own rate.</summary>
        Public Class Pozycja_HA
            Public KodTowaru As String
            Public Ilosc As Double
            Public CenaT As Double
            Public CenaWWD As Double
            Public StawkaVAT As Double
            Public Opis As String
            Public Atrybuty As Atrybuty_Class

            Public Sub Inicjuj_Wartosci()
                KodTowaru = ""
                Ilosc = 0
                CenaT = 0
                CenaWWD = 0
                StawkaVAT = -1
                Opis = ""
                Atrybuty = New Atrybuty_Class
            End Sub
        End Class
    End Class

End Namespace
