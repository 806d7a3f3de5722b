Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Struktury

''' <summary>The library's own rules that the jobs rest on.</summary>
Public Class Test_Biblioteka

    <Fact>
    Public Sub Nazwa_NIP_daty_kraje_UE_i_lista_zamowien_od_zera()
        Dim Platnik As New Dokument_HA_Class.Platnik_HA
        Dim Nazwa = "PRZEDSIĘBIORSTWO HANDLOWO USŁUGOWE ""KOWALSKI I WSPÓLNICY"" SPÓŁKA Z OGRANICZONĄ ODPOWIEDZIALNOŚCIĄ ODDZIAŁ W KRAKOWIE"
        ' The leading space is dropped, the three parts joined by single spaces give back the
        ' name, and each part has 1 to 50 characters.
        Platnik.Nazwa_rozbij_na_123(" " & Nazwa)
        Assert.Equal(Nazwa, Platnik.Nazwa)
        Assert.Equal(Nazwa, String.Join(" ", Platnik.Nazwa1, Platnik.Nazwa2, Platnik.Nazwa3))
        Assert.All({Platnik.Nazwa1, Platnik.Nazwa2, Platnik.Nazwa3}, Sub(l) Assert.InRange(l.Length, 1, 50))

        ' The country prefix is split off and spaces and dashes are removed; a number without a
        ' prefix leaves the country empty.
        Platnik.NIP_rozbij_na_NIP_i_kraj("PL 123-456-78-90")
        Assert.Equal(("1234567890", "PL"), (Platnik.Nip, Platnik.NipKraj))
        Platnik.NIP_rozbij_na_NIP_i_kraj("526-000-12-46")
        Assert.Equal(("5260001246", ""), (Platnik.Nip, Platnik.NipKraj))

        ' JK_Data_Parse gives Nothing, not an exception, for text that is no date.
        Assert.Equal(#5/1/2024 12:34:56 PM#, JK_Data_Parse("2024-05-01 12:34:56").Value)
        Assert.Null(JK_Data_Parse("WCZORAJ"))
        ' Accepts a Polish name, a lowercase code and an English name; a country outside the EU
        ' gives an empty string.
        Assert.Equal({"DE", "FR", "GR", ""}, {"Niemcy", "fr", "Greece", "Norwegia"}.Select(Function(k) JK_NIP.JK_Oddaj_Kraj_UE_ISO(k)))

        ' Starting from Nothing, AddNew still leaves a list of exactly one document.
        Dim Lista As Dokumenty_HA_Class = Nothing
        Lista.AddNew(New Dokument_HA_Class)
        Assert.Single(Lista.Dokumenty_HA)
    End Sub

    <Fact>
    Public Sub Ustawienie_niezapisane_daje_domyslna_a_zapisane_swoja_wartosc()
        ' A fresh key per run, so no value saved by an earlier run is read. A key that is neither
        ' registered nor saved reads as empty.
        Dim Klucz = "Test " & Guid.NewGuid.ToString("N")
        Assert.Equal("", Rejestr_Odczytaj(Klucz))
        MyApp_Par_Dodatkowe.AddNew(Klucz, "domyślna", "Testy")
        Assert.Equal("domyślna", Rejestr_Odczytaj(Klucz))
        Rejestr_Zapisz(Klucz, "zapisana")
        Assert.Equal("zapisana", Rejestr_Odczytaj(Klucz))
    End Sub

    <Fact>
    Public Sub Okno_statusu_liczy_bledy_i_ostrzezenia_od_nowego_raportu()
        Na_Watku_UI(Sub()
                        Form_Status_Dodaj_Opis("#Cstary błąd")
                        ' Clearing resets the list and both counters, so the earlier error is not
                        ' counted. After it, #C counts as an error, #P as a warning and #S as
                        ' neither; the prefix is cut from the shown text and the debug entry is
                        ' not listed.
                        Form_Status_Kasuj_Poprzedne_Statusy()
                        Form_Status_Dodaj_Opis("#Cbłąd")
                        Form_Status_Dodaj_Opis("#Postrzeżenie", False)
                        Form_Status_Dodaj_Opis("#Sszczegół")
                        Form_Status_Dodaj_Opis_Debug("#Cślad")
                        Assert.Equal((1, 1), (Form_Status_Bledow, Form_Status_Ostrzezen))
                        Assert.Equal({"błąd", "ostrzeżenie", "szczegół"}, Form_Status_Okno.Lista.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Nieudane_logowanie_mowi_dlaczego_i_daje_Tag_False()
        Na_Watku_UI(Sub()
                        Nowa_Firma()
                        MyApp_Par_Dodatkowe.AddNew("Firma", "DEMO", "Połączenie z ERP")
                        Rejestr_Zapisz("Firma", "NIEMA")
                        Using Forma As New Form
                            ' NIEMA is no company in the copied folder, so logging in fails with
                            ' one window, which Z_Oknami closes, and Tag becomes False.
                            Dim Tytuly = Z_Oknami(Sub() Module_JK_Tabele.Ustal_Connection(Forma, False, "KB;KP"))
                            Assert.Equal(False, Forma.Tag)
                            Assert.Equal({"Błąd logowania do firmy NIEMA"}, Tytuly)
                        End Using
                        ' Puts the saved company back for code that reads it without resetting
                        ' settings.
                        Rejestr_Zapisz("Firma", "DEMO")
                    End Sub)
    End Sub

End Class
