Imports JK_Bibliotekax_4
Imports JK_Import_RO_Woocommerce

''' <summary>The rules that reading a file and generating documents rest on.</summary>
Public Class Test_Reguly

    ''' <summary>
    ''' Builds one order in the file's older layout: the given key, the extra elements before
    ''' Products, and one ETUI item at price 10, quantity 1.
    ''' </summary>
    Private Shared Function Zamowienie(Nr As String, Tresc As String) As String
        Return $"<Order><OrderKey>{Nr}</OrderKey>{Tresc}<Products><Product><Sku>ETUI</Sku><Item_Price>10</Item_Price><Qty>1</Qty></Product></Products></Order>"
    End Function

    ''' <summary>
    ''' Skips the dialog: writes the text to a temp file and calls the form's private decoding
    ''' method by reflection, returning its Boolean result.
    ''' </summary>
    Private Shared Function Odczytaj(Forma As Form1, Zawartosc As String) As Boolean
        Dim Plik = IO.Path.GetTempFileName()
        IO.File.WriteAllText(Plik, Zawartosc)
        Return CBool(Prywatna(Forma, "Wczytaj_plik_XML_Woocommerse_dekoduj_dane", Plik))
    End Function

    <Fact>
    Public Sub Nowy_format_waluta_przed_cenami_i_dostawa_tylko_niezerowa()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1(New Dictionary(Of String, String) From {{"Format pliku do importu", "Nowy format"}})
                        ' In the first post Currency precedes the item, so 1,234.50 (comma as
                        ' thousands separator) becomes 1234.5 in CenaWWD with CenaT 0, and
                        ' shipping 0 adds no Dostawa line. In the second post the item comes
                        ' before Currency, so its 10.5 lands in CenaT, while the shipping 7.5,
                        ' read after Currency, goes to CenaWWD.
                        Assert.True(Odczytaj(Forma,
                            "<data><post><OrderKey>2001</OrderKey><Order_Id>77</Order_Id><Currency>EUR</Currency><Order_Shipping>0</Order_Shipping>" &
                            "<OrderItems><Item><Sku>PEN-32</Sku><Item_Price>1,234.50</Item_Price><Qty>1</Qty></Item></OrderItems></post>" &
                            "<post><OrderKey>2002</OrderKey><OrderItems><Item><Sku>ETUI</Sku><Item_Price>10.5</Item_Price><Qty>3</Qty></Item></OrderItems>" &
                            "<Currency>EUR</Currency><Order_Shipping>7.5</Order_Shipping></post></data>"))
                        Dim Dokumenty = GenerujDokumenty_RO._Dokumenty_HA.Dokumenty_HA
                        Assert.Equal(("2001", "77", "EUR"), (Dokumenty(0).NumerObcyDokumentu, Dokumenty(0).NumerIDObcegoDokumentu, Dokumenty(0).Waluta))
                        Assert.Equal({("PEN-32", 0.0, 1234.5)}, Dokumenty(0).Pozycje.Select(Function(p) (p.KodTowaru, p.CenaT, p.CenaWWD)))
                        Assert.Equal({("ETUI", 10.5, 0.0), ("Dostawa", 0.0, 7.5)}, Dokumenty(1).Pozycje.Select(Function(p) (p.KodTowaru, p.CenaT, p.CenaWWD)))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Bledy_odczytu_brak_pliku_nie_XML_i_nie_liczba_wylaczaja_import()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        Wczytaj_Plik(Forma, "<Orders>" & Zamowienie("1", "") & "</Orders>")
                        Assert.True(Forma.Button_Zapisz.Enabled)
                        ' The dialog is closed unanswered, which reports that no file was chosen
                        ' and disables Zapisz again.
                        Z_Oknami(Sub() Forma.Button_Wczytaj.PerformClick())
                        Assert.Equal("Nie wybrano pliku do wczytania!", Forma.TSL_Status.Text)
                        Assert.False(Forma.Button_Zapisz.Enabled)

                        ' Each failed read shows the Open dialog and then one error window,
                        ' disables Zapisz and drops the decoded documents: here unclosed XML,
                        ' below a shipping cost that is not a number.
                        Assert.Equal({"Open", "Błąd struktury XML"}, Wczytaj_Plik(Forma, "<Orders><Order>"))
                        Assert.False(Forma.Button_Zapisz.Enabled)
                        Assert.Null(GenerujDokumenty_RO._Dokumenty_HA)

                        Assert.Equal({"Open", "Błąd dekodowania danych pliku XML"}, Wczytaj_Plik(Forma, "<Orders>" & Zamowienie("1", "<Order_Shipping>darmowa</Order_Shipping>") & "</Orders>"))
                        Assert.False(Forma.Button_Zapisz.Enabled)
                        Assert.Null(GenerujDokumenty_RO._Dokumenty_HA)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Platnik_po_NIP_po_kodzie_nowy_lub_jednorazowy_odbiorca_i_forma_platnosci()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        ' Order 3001 has a German NIP and differing billing and shipping first
                        ' names, 3002 a Polish NIP with the same name on both, 3003 a French NIP
                        ' unknown to the company, and 3004 no NIP at all.
                        Assert.True(Odczytaj(Forma, "<Orders>" &
                            Zamowienie("3001", "<Billing_NIP>DE811907980</Billing_NIP><Billing_First_Name>Hans</Billing_First_Name><Shipping_First_Name>Eva</Shipping_First_Name><Payment_Method>zapłata przelewem</Payment_Method>") &
                            Zamowienie("3002", "<Billing_NIP>779-101-13-27</Billing_NIP><Billing_First_Name>Ola</Billing_First_Name><Shipping_First_Name>Ola</Shipping_First_Name><Payment_Method>karta</Payment_Method>") &
                            Zamowienie("3003", "<Billing_NIP>FR 12345678901</Billing_NIP><Billing_Company>Societe SA</Billing_Company><Billing_Country>Francja</Billing_Country><Payment_Method></Payment_Method>") &
                            Zamowienie("3004", "<Payment_Method>gotówka</Payment_Method>") & "</Orders>"))
                        GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Forma)
                        Dim RO = Dokumenty_RO()
                        ' The German NIP gives code MUSTER, the other NIPs give their digits, and
                        ' the order without NIP gets !NIEOKREŚLONY!. Only 3002, whose names agree,
                        ' gets the payer as receiver.
                        Assert.Equal({"MUSTER", "7791011327", "12345678901", "!NIEOKREŚLONY!"}, RO.Select(Function(d) d.@TrN_PodmiotKod))
                        Assert.Equal({"!NIEOKREŚLONY!", "7791011327", "!NIEOKREŚLONY!", "!NIEOKREŚLONY!"}, RO.Select(Function(d) d.@TrN_OdbiorcaKod))
                        ' The transfer phrasing, card and an empty method all end as przelew,
                        ' while gotówka stays gotówka.
                        Assert.Equal({"przelew", "przelew", "przelew", "gotówka"}, RO.Select(Function(d) d.@TrN_FormaPlatnosci))
                        ' The French buyer gets export type 10, WOSS 1 and receiver country FR.
                        Assert.Equal({"10", "1", "FR"}, {RO(2).@TrN_Export, RO(2).@TrN_RozliczamPodatekWOSS, RO(2).@TrN_OdbNipKraj})
                        ' A contractor unknown by NIP is added to the company, coded by its NIP
                        ' digits, with its name uppercased.
                        Dim Nowy = Firma().Root.<Kontrahenci>.<Kontrahent>.Single(Function(k) k.@Knt_Kod = "12345678901")
                        Assert.Equal({"SOCIETE SA", "FR", "10"}, {Nowy.@Knt_Nazwa1, Nowy.@Knt_NipKraj, Nowy.@Knt_Export})
                    End Sub)
    End Sub

    <Fact>
    Public Sub Pomija_statusy_z_listy_zapisuje_zatwierdzony_a_brak_towaru_wstrzymuje_tylko_swoj_dokument()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1(New Dictionary(Of String, String) From {{"Czy zapisywać dokumenty do Bufora <Tak/Nie>", "Nie"}})
                        ' 4001 has status wc-pending, 4002 has SKU BRAK and no price, and 4003 has
                        ' a normal item.
                        Assert.True(Odczytaj(Forma, "<Orders>" & Zamowienie("4001", "<Order_Status>wc-pending</Order_Status>") &
                            "<Order><OrderKey>4002</OrderKey><Order_Status>wc-completed</Order_Status><Products><Product><Sku>BRAK</Sku><Qty>1</Qty></Product></Products></Order>" &
                            Zamowienie("4003", "<Order_Status>wc-completed</Order_Status>") & "</Orders>"))
                        GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Forma)
                        Dim RO = Dokumenty_RO()
                        ' Only 4003 is written: the pending order is skipped, and 4002 is held
                        ' back without stopping the others.
                        Assert.Equal({"4003"}, RO.Select(Function(d) d.@TrN_NumerObcy))
                        ' With buffer saving set to Nie, the document is saved with TrN_Bufor 0.
                        Assert.Equal("0", RO(0).@TrN_Bufor)
                        ' Orders that were not written keep their own status, uppercased; the
                        ' written one is reported as wc-processing.
                        Assert.Equal({"4001=WC-PENDING", "4002=WC-COMPLETED", "4003=wc-processing"}, GenerujDokumenty_RO.ListaStatusow.Select(Function(s) s.Key & "=" & s.Value))
                        ' The held-back document adds one warning, and the status bar says the
                        ' import ended with errors.
                        Assert.Equal(1, Module_Form_Status.Form_Status_Ostrzezen)
                        Assert.Equal("Koniec importu z błędami!", Forma.TSL_Status.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub Wersja_demo_zapisuje_najwyzej_5_dokumentow()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        ' Seven orders are built, with keys 5001 to 5007. Generation still reports
                        ' success, but only the first five are written.
                        Assert.True(Odczytaj(Forma, "<Orders>" & String.Concat(Enumerable.Range(1, 7).Select(Function(i) Zamowienie("500" & i, ""))) & "</Orders>"))
                        Assert.True(GenerujDokumenty_RO.Generuj_Dokumenty_RO1(Forma))
                        Assert.Equal({"5001", "5002", "5003", "5004", "5005"}, Dokumenty_RO().Select(Function(d) d.@TrN_NumerObcy))
                    End Sub)
    End Sub

End Class
