Imports JK_Bibliotekax_4.JK_Struktury

''' <summary>The work with the ERP through its API: logging in, orders already there, customers, attributes and items.</summary>
Public Module JK_Module_Optima
    Public JK_OPT_Login As CDNBase.ILogin
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>Logs in with the connection settings (Operator and Firma, unless given) and leaves the login in Login. A failure is told in a message (Pokaz_Komunikat) or in the status window.</summary>
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, Kod_Operatora As String, Aplikacja As CDNBase.ApplicationClass, ByRef Login As CDNBase.ILogin,
                                         Pokaz_Komunikat As Boolean, Firma As String, Opis_w_Statusie As Boolean) As Boolean
        MyApp_Par_Dodatkowe.AddNew("Operator", "ADMIN", "Połączenie z ERP")
        MyApp_Par_Dodatkowe.AddNew("Hasło operatora", "", "Połączenie z ERP")
        MyApp_Par_Dodatkowe.AddNew("Firma", "DEMO", "Połączenie z ERP")
        Kod_Operatora = If(Kod_Operatora, Rejestr_Odczytaj("Operator", False).ToString.Trim)
        Firma = If(Firma, Rejestr_Odczytaj("Firma", False).ToString.Trim)
        Try
            Login = Aplikacja.Login(Kod_Operatora, Rejestr_Odczytaj("Hasło operatora", False).ToString, Firma)
            If Opis_w_Statusie Then Form_Status_Dodaj_Opis("#SZalogowano: " & Kod_Operatora & ", firma " & Firma & ", moduły " & Moduly, False)
            Return True
        Catch ex As Exception
            Login = Nothing
            If Pokaz_Komunikat Then
                JK_Komunikat(_Tlo.Kolor_Czerwony, _Ikona.BLAD, "Błąd logowania do firmy " & Firma, ex.Message)
            Else
                Form_Status_Dodaj_Opis("#CBłąd logowania do firmy " & Firma & " (moduły " & Moduly & "): " & ex.Message, False)
            End If
            Return False
        End Try
    End Function

    Public Sub Wylogowanie(Forma As Form_Pusta, Opis_w_Statusie As Boolean)
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
        If Opis_w_Statusie Then Form_Status_Dodaj_Opis("#SWylogowano.", False)
        If Forma IsNot Nothing Then Forma.TSL_Status.Text = "Wylogowano."
    End Sub

    ''' <summary>The RO documents (type Typ, numbered from the definition Symbol) that this program made: they carry its attribute.</summary>
    Private Function Dokumenty_RO_Programu(Symbol As String, Typ As Integer, Kod_Atrybutu_Aplikacji As String) As List(Of CDNHlmn.IDokumentHaMag)
        Dim Dokumenty As IEnumerable = JK_OPT_Login.CreateSession.CreateObject("CDN.DokumentyHaMag")
        Return Dokumenty.Cast(Of CDNHlmn.IDokumentHaMag).Where(
            Function(d) d.TypDokumentu = Typ AndAlso d.NumerPelny.StartsWith(Symbol & "/") AndAlso
                        Znajdz_Atrybut(d.Atrybuty, Kod_Atrybutu_Aplikacji) IsNot Nothing).ToList
    End Function

    Private Function Znajdz_Atrybut(Atrybuty As IEnumerable, Kod As String) As CDNHeal.DokAtrybut
        Return Atrybuty.Cast(Of CDNHeal.DokAtrybut).FirstOrDefault(Function(a) String.Equals(a.Kod, Kod, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>An order that already has its RO takes that RO's status attribute as its StatusDokumentu.</summary>
    Public Sub Oddaj_ATR_Status_by_TrN_NumerObcy(Dokumenty As Dokumenty_HA_Class, Kod_Atrybutu_Statusu As String, Symbol As String, Typ As Integer, Kod_Atrybutu_Aplikacji As String, Forma As Form_Pusta)
        Dim RO_Programu = Dokumenty_RO_Programu(Symbol, Typ, Kod_Atrybutu_Aplikacji)
        For Each Dokument In Dokumenty.Dokumenty_HA
            Dim RO = RO_Programu.FirstOrDefault(Function(d) d.NumerObcy = Dokument.NumerPelny)
            Dim Status = If(RO Is Nothing, Nothing, Znajdz_Atrybut(RO.Atrybuty, Kod_Atrybutu_Statusu))
            If Status IsNot Nothing Then
                Dokument.StatusDokumentu = Status.Wartosc
                Form_Status_Dodaj_Opis("#S  zamówienie " & Dokument.NumerPelny & " ma już dokument " & RO.NumerPelny & ", status: " & Status.Wartosc, False)
            End If
        Next
    End Sub

    ''' <summary>Drops the orders whose status is in the ';'-separated list (case ignored).</summary>
    Public Sub Kontrola_Dopuszczenia_Dokumentu_Do_Importu(Dokumenty As Dokumenty_HA_Class, Lista_Statusow As String, Forma As Form_Pusta)
        Dim Statusy = Lista_Statusow.Split(";"c).Select(Function(s) s.Trim.ToUpper).Where(Function(s) s <> "").ToList
        For Each Dokument In Dokumenty.Dokumenty_HA.ToList
            If Statusy.Contains(Dokument.StatusDokumentu.Trim.ToUpper) Then
                Dokumenty.Dokumenty_HA.Remove(Dokument)
                Form_Status_Dodaj_Opis("#PPomijam zamówienie " & Dokument.NumerPelny & ": status " & Dokument.StatusDokumentu, False)
            End If
        Next
    End Sub

    ''' <summary>Drops the orders whose number (after Prefiks_Numeru) is already the NumerObcy of an RO this program made; Pokaz_Komunikat also lists them in a message.</summary>
    Public Sub Kontrola_Duplikacji_RO_TrN_NumerObcy(Pokaz_Komunikat As Boolean, Dokumenty As Dokumenty_HA_Class, Symbol As String, Kod_Atrybutu_Aplikacji As String, Forma As Form_Pusta, Prefiks_Numeru As String)
        Dim Pominiete As New List(Of String)
        Dim RO_Programu = Dokumenty_RO_Programu(Symbol, 308, Kod_Atrybutu_Aplikacji)
        For Each Dokument In Dokumenty.Dokumenty_HA.ToList
            Dim RO = RO_Programu.FirstOrDefault(Function(d) d.NumerObcy = Prefiks_Numeru & Dokument.NumerPelny)
            If RO IsNot Nothing Then
                Dokumenty.Dokumenty_HA.Remove(Dokument)
                Pominiete.Add(Dokument.NumerPelny)
                Form_Status_Dodaj_Opis("#PPomijam zamówienie " & Dokument.NumerPelny & ": jest już dokument " & RO.NumerPelny, False)
            End If
        Next
        If Pokaz_Komunikat AndAlso Pominiete.Count > 0 Then JK_Komunikat(_Tlo.Bez_Zmian, _Ikona.Uwaga_Wykrzyknik_16x16, "Zamówienia już zaimportowane", String.Join(", ", Pominiete))
    End Sub

    ''' <summary>Adds the attributes to the document, or to its item Pozycja when given. A value longer than 1024 (item: 100) characters is cut, or with Dziel spread over several attributes of the same code. Aktualizuj overwrites an attribute of the same code.</summary>
    Public Sub JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Dokument As CDNHlmn.IDokumentHaMag, Pozycja As CDNHlmn.ElementHaMag, Dziel As Boolean, Atrybuty As List(Of Atrybuty_Class.Atrybut), Forma As Form_Pusta, Aktualizuj As Boolean)
        Dim Kolekcja As CDNBase.Kolekcja = If(Pozycja Is Nothing, Dokument.Atrybuty, Pozycja.Atrybuty)
        Dim Limit = If(Pozycja Is Nothing, 1024, 100)
        For Each _Atrybut In Atrybuty
            Dim Wartosc = If(_Atrybut.Wartosc, "")
            Do
                Dim Atrybut = If(Aktualizuj, Znajdz_Atrybut(Kolekcja, _Atrybut.Kod), Nothing)
                If Atrybut Is Nothing Then Atrybut = Kolekcja.AddNew()
                Atrybut.Kod = _Atrybut.Kod
                Atrybut.Wartosc = Left(Wartosc, Limit)
                Form_Status_Dodaj_Opis("#S     atrybut " & Atrybut.Kod & ": " & Atrybut.Wartosc, False)
                Wartosc = Mid(Wartosc, Limit + 1)
            Loop While Dziel AndAlso Wartosc <> ""
        Next
    End Sub

    ''' <summary>Adds the items: product by code, quantity, price (CenaT, CenaWWD in a foreign currency), VAT rate (the product's when not given) and attributes. False when an item's product is missing.</summary>
    Public Function JK_OPT_Dodaj_Pozycje_HA(Sesja As CDNBase.AdoSession, Dokument As CDNHlmn.IDokumentHaMag, Pozycje As Dokument_HA_Class.Pozycja_HA(), Forma As Form_Pusta, Dziel As Boolean, Pokaz_Komunikat As Boolean) As Boolean
        Dim Wynik = True
        Dim Towary As IEnumerable = Sesja.CreateObject("CDN.Towary")
        For Each Pozycja In Pozycje
            Dim Towar = Towary.Cast(Of CDNTwrb1.Towar).FirstOrDefault(Function(t) String.Equals(t.Kod, Pozycja.KodTowaru, StringComparison.OrdinalIgnoreCase))
            If Towar Is Nothing Then
                Form_Status_Dodaj_Opis("#C     Brak towaru o kodzie: " & Pozycja.KodTowaru, False)
                If Pokaz_Komunikat Then JK_Komunikat(_Tlo.Kolor_Czerwony, _Ikona.BLAD, "Brak towaru", Pozycja.KodTowaru)
                Wynik = False
                Continue For
            End If
            Dim Element As CDNHlmn.ElementHaMag = Dokument.Elementy.AddNew()
            Element.Towar = Towar
            Element.Ilosc = Pozycja.Ilosc
            Element.CenaT = Pozycja.CenaT
            Element.CenaWWD = Pozycja.CenaWWD
            Element.StawkaVAT = If(Pozycja.StawkaVAT < 0, Towar.Stawka, Pozycja.StawkaVAT)
            Form_Status_Dodaj_Opis("#S     pozycja: " & Towar.Kod & " x " & Pozycja.Ilosc, False)
            JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Dokument, Element, Dziel, Pozycja.Atrybuty.Atrybuty, Forma, False)
        Next
        Return Wynik
    End Function

    ''' <summary>A new customer from the payer's data, coded by its NIP; EU outside Poland gives Export 10. Zapisz saves it at once in its own session, else it goes with the given session.</summary>
    Public Function JK_OPT_Dodaj_KNT(Login As CDNBase.ILogin, Sesja As CDNBase.AdoSession, Platnik As Dokument_HA_Class.Platnik_HA, Pokaz_Komunikat As Boolean, Zapisz As Boolean) As CDNHeal.Kontrahent
        Dim _Sesja = If(Zapisz, Login.CreateSession, Sesja)
        Dim Kontrahent As CDNHeal.Kontrahent = CType(_Sesja.CreateObject("CDN.Kontrahenci"), CDNBase.ICollection).AddNew()
        Kontrahent.Akronim = Platnik.Nip
        Kontrahent.Nazwa1 = Platnik.Nazwa1
        Kontrahent.Nazwa2 = Platnik.Nazwa2
        Kontrahent.Nazwa3 = Platnik.Nazwa3
        Kontrahent.Nip = Platnik.Nip
        Kontrahent.NipKraj = Platnik.NipKraj
        Kontrahent.Email = Platnik.Adres.Email
        Kontrahent.Telefon = Platnik.Adres.Telefon
        Kontrahent.Adres.Ulica = Platnik.Adres.Ulica
        Kontrahent.Adres.Miasto = Platnik.Adres.Miasto
        Kontrahent.Adres.KodPocztowy = Platnik.Adres.KodPocztowy
        Kontrahent.Adres.Kraj = Platnik.Adres.Kraj
        Dim Kraj = JK_NIP.JK_Oddaj_Kraj_UE_ISO(If(Platnik.NipKraj <> "", Platnik.NipKraj, Platnik.Adres.Kraj))
        Kontrahent.Export = If(Kraj <> "" AndAlso Kraj <> "PL", 10, 0)
        Try
            If Zapisz Then _Sesja.Save()
        Catch ex As Exception
            If Pokaz_Komunikat Then JK_Komunikat(_Tlo.Kolor_Czerwony, _Ikona.BLAD, "Błąd zapisu kontrahenta " & Platnik.Nip, ex.Message)
            Throw
        End Try
        Return Kontrahent
    End Function
End Module

Public Module Module_JK_Tabele
    ''' <summary>Logs in to the ERP company with the connection settings: Forma.Tag True after a working login; else the user is told why and Tag is False. Without Pozostaw_Zalogowanego it logs out again.</summary>
    Public Sub Ustal_Connection(Forma As Form, Pozostaw_Zalogowanego As Boolean, Moduly As String)
        Forma.Tag = JK_CDN_Logowanie_OPT(Moduly, Nothing, New CDNBase.ApplicationClass, JK_OPT_Login, True, Nothing, False)
        If Not Pozostaw_Zalogowanego Then Wylogowanie(Nothing, False)
    End Sub
End Module
