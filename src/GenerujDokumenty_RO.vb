' Imports rows of a shop export into Comarch ERP Optima as trade documents, and registers the
' settings that drive that import. MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO
' declares each setting with its default value. Generuj_Dokumenty_RO1 reads those settings back by
' the same label text and logs in to Optima. It then walks the rows in _Dokumenty_HA: each time
' NumerPelny changes, it saves the previous document and opens a new one in a fresh session, with
' payer, receiver, payment form and attributes. Every row adds its lines to the open document, and
' the last document is saved after the loop.
Imports JK_Bibliotekax_4

Module GenerujDokumenty_RO
    'Deklaracje zmiennych Optimy

    Public Faktury As CDNHlmn.DokumentyHaMag, Faktura As CDNHlmn.IDokumentHaMag, Kontrahenci As CDNBase.ICollection, KontrahentPlatnik As CDNHeal.IKontrahent, KontrahentOdbiorca As CDNHeal.IKontrahent, Towary As CDNTwrb1.Towary, Towar As CDNTwrb1.Towar
    ''' <summary>
    ''' Maps each row's NumerIDObcegoDokumentu to its status. It is rebuilt at the start of every
    ''' run and overwritten with the buffer or confirmed status once a document is saved, so it can
    ''' be read afterwards as the outcome per order.
    ''' </summary>
    Public ListaStatusow As New Dictionary(Of String, String)
    ''' <summary>
    ''' Holds the rows to import and must be filled before Generuj_Dokumenty_RO1 runs. If it is
    ''' still Nothing, the first Count access throws and the outer Catch ends the run with False.
    ''' </summary>
    Public _Dokumenty_HA As JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class = Nothing
    ''' <summary>
    ''' Registers every setting with its default value and group name (the fourth argument). The
    ''' generator reads each one back by its exact label text, so a label changed here must be
    ''' changed in the matching Rejestr_Odczytaj call too. Entries built with the ComboBox type
    ''' offer only the Tak/Nie choice, and the generator treats any value other than TAK (after trim
    ''' and upper-case) as No.
    ''' </summary>
    Public Sub MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()
        MyApp_Par_Dodatkowe.AddNew(False, "Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>", "Tak", "Wspólne", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})

        ' The 1024- and 100-character limits named here are not enforced in this module. The
        ' generator only passes the resulting flags to the attribute helpers for header and line
        ' attributes.
        MyApp_Par_Dodatkowe.AddNew(False, "Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", "Tak", "Wspólne", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew(False, "Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", "Tak", "Wspólne", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew(False, "Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", "Tak", "Wspólne", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew(False, "Czy zapisywać dokumenty do Bufora <Tak/Nie>", "Tak", "Wspólne", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        ' The code of the Optima contractor used whenever a payer has no NIP, or a receiver cannot
        ' be matched to a contractor.
        MyApp_Par_Dodatkowe.AddNew(False, "Kod kontrahenta jednorazowego", "!NIEOKREŚLONY!", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Nr zamówienia", "OrderKey", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny NrID zamówienia", "Order_Id", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Data sprzedaży", "Order_Date", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Waluta", "Currency", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Metoda płatności", "Payment_Method", "Nagłówek dokumentu")
        ' Read as an Integer and added as days to the issue date to set DataWys. A non-numeric
        ' value fails the conversion and the outer Catch ends the run.
        MyApp_Par_Dodatkowe.AddNew(False, "Na ile dni ustawić ważność rezerwacji zamówienia", "10", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Symbol dokumentu RO", "RO", "Nagłówek dokumentu")

        MyApp_Par_Dodatkowe.AddNew(False, "Domyślna forma płatności", "przelew", "Nagłówek dokumentu")
        ' Format is source;target pairs separated by #. Both sides are trimmed and upper-cased
        ' when the map is built, and only the first pair for a given source is kept.
        MyApp_Par_Dodatkowe.AddNew(False, "Mapowanie form płatności", "przelew bankowy;przelew#zapłata przelewem;przelew", "Nagłówek dokumentu")
        ' Semicolon-separated status codes, passed as one string to
        ' Kontrola_Dopuszczenia_Dokumentu_Do_Importu.
        MyApp_Par_Dodatkowe.AddNew(False, "Lista statusów dokumentów powodujących pominięcie dokumentu podczas importu", "wc-pending;wc-on-hold;wc-cancelled", "Nagłówek dokumentu")
        ' The generator writes one of these two values into the status attribute and ListaStatusow
        ' after a save, choosing by the Bufor flag the document was saved with.
        MyApp_Par_Dodatkowe.AddNew(False, "Ustaw ten status dla nowego RO w buforze", "wc-checkout-draft", "Nagłówek dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Ustaw ten status dla nowego RO NIE w buforze (zatwierdzonego)", "wc-processing", "Nagłówek dokumentu")

        MyApp_Par_Dodatkowe.AddNew(False, "Kod atrybutu z nazwą aplikacji importującej", "Aplikacja", "Nagłówek dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Kod atrybutu ze statusem dokumentu", "Status", "Nagłówek dokumentu (atrybut)")

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Opis zamówienia", "Order_Notes", "Nagłówek dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Status zamówienia", "Order_Status", "Nagłówek dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Faktura (1 = Tak)", "Faktura", "Nagłówek dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Dodatkowe atrybuty (rozdzielone średnikiem)", "P24_order_id; P24_order_session_id; Paczkomat_kod; Express", "Nagłówek dokumentu (atrybut)")

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Email", "Billing_Email", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Telefon", "Billing_Phone", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Imię", "Billing_First_Name", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Nazwisko", "Billing_Last_Name", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Nazwa firmy", "Billing_Company", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik NIP", "Billing_NIP", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Miasto", "Billing_City", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Kod Pocztowy", "Billing_Postcode", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Adres", "Billing_Address", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Płatnik Kraj", "Billing_Country", "Dane płatnika")
        MyApp_Par_Dodatkowe.AddNew(False, "Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane płatnika", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Telefon", "Shipping_Phone", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Email", "Shipping_Email", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Imię", "Shipping_First_Name", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Nazwisko", "Shipping_Last_Name", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Nazwa firmy", "Shipping_Company", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Miasto", "Shipping_City", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Kod Pocztowy", "Shipping_Postcode", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Adres", "Shipping_Address", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Odbiorca Kraj", "Shipping_Country", "Dane odbiorcy")
        MyApp_Par_Dodatkowe.AddNew(False, "Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", "Nie", "Dane odbiorcy", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Kod towaru", "Sku", "Pozycje dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Cena", "Item_Price", "Pozycje dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Ilość", "Qty", "Pozycje dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny stawka VAT", "VAT_rate", "Pozycje dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Koszt wysyłki", "Order_Shipping", "Pozycje dokumentu")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Nazwa wysyłki", "Shipping_Method_Title", "Pozycje dokumentu")

        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Product_image_front", "Product_image_front", "Pozycje dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Nazwa kolumny Product_image_back", "Product_image_back", "Pozycje dokumentu (atrybut)")
        MyApp_Par_Dodatkowe.AddNew(False, "Dodatkowe atrybuty pozycji (rozdzielone średnikiem)", "GRAWER_PEN_PRZOD; GRAWER_PEN_TYL; GRAWER_NA_PUD_PRZOD; GRAWER_NA_PUD_TYL; KOLOR_MALOWANIA; RODZAJ_PENDRIVE; POJEMNOSC_USB", "Pozycje dokumentu (atrybut)")

        MyApp_Par_Dodatkowe.AddNew(False, "Usuń tekst z adresu zdjęcia (product_image_front)", "https://sklep.example/wp-content/uploads/configurator-order/", "Oczyszczanie danych")
        MyApp_Par_Dodatkowe.AddNew(False, "Usuń tekst z adresu zdjęcia (product_image_back)", "https://sklep.example/wp-content/uploads/configurator-order/", "Oczyszczanie danych")


    End Sub

    ''' <summary>
    ''' Returns True only when login succeeds and the whole row loop, including the final save,
    ''' finishes without an exception reaching the outer Catch. Failed saves of single documents are
    ''' reported but still end with True. Forma_Wolajaca only receives status icons and texts.
    ''' </summary>
    Public Function Generuj_Dokumenty_RO1(Optional Forma_Wolajaca As JK_Bibliotekax_4.Form_Pusta = Nothing) As Boolean
        Dim _Dokument As JK_Struktury.Dokument_HA_Class
        ' Clears earlier status messages, so the error and warning counters checked at the end
        ' count only this run.
        Form_Status_Kasuj_Poprzedne_Statusy()

        Dim _OK As Boolean = False
        Try

            'Logowanie do Optimy ********************************************************************************************************************************
            Dim _Modul_Opt As String = "KB;HA"
            ' The "KB;HA" module list is passed to the login helper, which fills JK_OPT_Login.
            ' Every session created later comes from that login.
            Dim JK_OPT_ApplicationClass As New CDNBase.ApplicationClass  'zalogowanie HR - CDNBase.ApplicationClass zalogowanie do KB i HA - CDNHlmn.ApplicationClass
            If JK_CDN_Logowanie_OPT(_Modul_Opt, Nothing, JK_OPT_ApplicationClass, JK_OPT_Login, False, Nothing, False) Then


                Dim _Licznik_Dokumentow As Integer = 0
                Dim _Poprzedni_Dokument_NumerPelny As String = ""
                Dim _Dokument_Do_Zapisu As Boolean = True


                ' Each Tak/Nie setting becomes True only when its trimmed, upper-cased value is
                ' exactly TAK. An empty or misspelled value therefore means No.
                Dim _Czy_Zapisywać_dokumenty_do_Bufora As Boolean = (JK_Rejestry.Rejestr_Odczytaj("Czy zapisywać dokumenty do Bufora <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                Dim _Kontrahent_jednorazowy As String = JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta jednorazowego", False).ToString.Trim

                Dim _Zakladaj_wiele_atrybutow As Boolean = (JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")
                Dim _Zakladaj_wiele_atrybutow_Pozycje As Boolean = (JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                Dim _Ilosc_dni_WAZN_RESERVACJI_UNTIL_DATE As Integer = JK_Rejestry.Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia", False).ToString.Trim

                Dim _Forma_Platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim

                Dim _Kotroluj_Istnienie_Zamowienia_RO_Warunek_NumerObcy As Boolean
                Dim _Symbol_Dokumentu_RO, _Kod_atrybutu_Aplikacja, _Kod_atrybutu_Status_Dokumentu As String
                Dim _Lista_Statusow_Pomijanych As String
                Dim _Status_Dokumentu_Bufor, _Status_Dokumentu_Zatwierdzony As String
                _Kotroluj_Istnienie_Zamowienia_RO_Warunek_NumerObcy = (JK_Rejestry.Rejestr_Odczytaj("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", False).ToString.Trim().ToUpper() = "TAK")
                ' The symbol is upper-cased once here and then used both for the duplicate check
                ' and for choosing the numbering definition of new documents.
                _Symbol_Dokumentu_RO = JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RO", False).ToString.Trim.ToUpper
                _Kod_atrybutu_Aplikacja = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu z nazwą aplikacji importującej", False).ToString.Trim
                _Kod_atrybutu_Status_Dokumentu = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu ze statusem dokumentu", False).ToString.Trim
                _Lista_Statusow_Pomijanych = JK_Rejestry.Rejestr_Odczytaj("Lista statusów dokumentów powodujących pominięcie dokumentu podczas importu", False).ToString.Trim
                _Status_Dokumentu_Bufor = JK_Rejestry.Rejestr_Odczytaj("Ustaw ten status dla nowego RO w buforze", False).ToString.Trim
                _Status_Dokumentu_Zatwierdzony = JK_Rejestry.Rejestr_Odczytaj("Ustaw ten status dla nowego RO NIE w buforze (zatwierdzonego)", False).ToString.Trim

                Dim _Mapowanie_Form_Platnosci_KEY_VALUE As New Dictionary(Of String, String)
                ' Example: the default "przelew bankowy;przelew#zapłata przelewem;przelew" gives
                ' PRZELEW BANKOWY → PRZELEW and ZAPŁATA PRZELEWEM → PRZELEW. A pair without a
                ' semicolon has no Rozbicie(1), which throws, and the outer Catch ends the run.
                For Each Para In JK_Rejestry.Rejestr_Odczytaj("Mapowanie form płatności", False).ToString.Split("#"c)
                    Dim Rozbicie = Para.Split(";"c)
                    If _Mapowanie_Form_Platnosci_KEY_VALUE.ContainsKey(Rozbicie(0).ToUpper.Trim) = False Then _Mapowanie_Form_Platnosci_KEY_VALUE.Add(Rozbicie(0).ToUpper.Trim, Rozbicie(1).ToUpper.Trim)
                Next

                Dim _Nadpisuj_Platnika_z_Optima = (JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")
                Dim _Nadpisuj_Odbiorce_z_Optima = (JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK")

                JK_OPT_Sesja = JK_OPT_Login.CreateSession

                ' A contractor collection is taken from a temporary session. The session variable
                ' is then cleared, so the first row finds JK_OPT_Sesja as Nothing and the save
                ' block at the top of the loop is skipped until a real document exists.
                Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                JK_OPT_Sesja = Nothing

                ' Called with document type 308, the same type later given to every new document,
                ' together with the status attribute code, the RO symbol and the application
                ' attribute code.
                Oddaj_ATR_Status_by_TrN_NumerObcy(_Dokumenty_HA, _Kod_atrybutu_Status_Dokumentu, _Symbol_Dokumentu_RO, 308, _Kod_atrybutu_Aplikacja, Form1)

                'przygotowuję kolekcje wyszukiwania
                ListaStatusow = New Dictionary(Of String, String)
                ' Fills ListaStatusow from every row before any filtering. Dictionary.Add throws
                ' on a repeated NumerIDObcegoDokumentu, and the outer Catch then stops the import
                ' before anything is saved.
                Dim _Ilosc_Dokumentow_HA_ As Integer = _Dokumenty_HA.Dokumenty_HA.Count
                Dim _Licznik_ As Integer = 0

                For _Licznik_ = 0 To _Ilosc_Dokumentow_HA_ - 1
                    _Dokument = _Dokumenty_HA.Dokumenty_HA(_Licznik_)
                    With _Dokument
                        ListaStatusow.Add(.NumerIDObcegoDokumentu, .StatusDokumentu)
                    End With
                Next

                ' Runs the status filter first and the optional duplicate check second, both on
                ' the shared _Dokumenty_HA collection, before any document is built.
                Kontrola_Dopuszczenia_Dokumentu_Do_Importu(_Dokumenty_HA, _Lista_Statusow_Pomijanych, Form1)

                If _Kotroluj_Istnienie_Zamowienia_RO_Warunek_NumerObcy Then Kontrola_Duplikacji_RO_TrN_NumerObcy(False, _Dokumenty_HA, _Symbol_Dokumentu_RO, _Kod_atrybutu_Aplikacja, Form1, "")

                ' The count is read again after the checks, so the main loop walks the collection
                ' as it stands now rather than the size taken for ListaStatusow.
                _Ilosc_Dokumentow_HA_ = _Dokumenty_HA.Dokumenty_HA.Count
                _Licznik_ = 0

                ' Rows that share NumerPelny must be consecutive. For NumerPelny values A, A, B:
                ' row 1 opens A, row 2 only adds lines to A, and row 3 saves A and opens B. B is
                ' saved after the loop. A value that appears again later starts a second, separate
                ' document.
                For _Licznik_ = 0 To _Ilosc_Dokumentow_HA_ - 1
                    _Dokument = _Dokumenty_HA.Dokumenty_HA(_Licznik_)
                    With _Dokument
                        ' This counts rows, not documents, and it drives both the "x z y" progress
                        ' text and the demo limit.
                        _Licznik_Dokumentow = _Licznik_Dokumentow + 1

                        ' Entered only on the first row of each new NumerPelny. Everything up to
                        ' the matching End If builds the header once per document.
                        If _Poprzedni_Dokument_NumerPelny <> .NumerPelny Then
                            'Dopisuję nowy dokument, zapisuję dotychczasowy  bufor
                            If IsNothing(JK_OPT_Sesja) = False And _Dokument_Do_Zapisu Then
                                Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)
                                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Zapisz_do_Optimy_24x24, "Zapisuję dokument do bazy...", False, False)
                                ' Lets the form repaint the status text before the blocking save.
                                Windows.Forms.Application.DoEvents()

                                ' 1 keeps the document in the buffer, 0 saves it confirmed,
                                ' according to the setting.
                                Faktura.Bufor = IIf(_Czy_Zapisywać_dokumenty_do_Bufora, 1, 0)

                                Try
                                    ' The first Save must succeed before the status is recorded.
                                    ' On failure the Catch runs and neither ListaStatusow nor the
                                    ' status attribute is changed.
                                    JK_OPT_Sesja.Save()
                                    'Zapisywanie gotowego dokumentu do Optimy 
                                    ListaStatusow(_Dokumenty_HA.Dokumenty_HA(_Licznik_ - 1).NumerIDObcegoDokumentu) = IIf(Faktura.Bufor = 1, _Status_Dokumentu_Bufor, _Status_Dokumentu_Zatwierdzony)
                                    Dim _Atrybuty_Statusu As New JK_Struktury.Atrybuty_Class
                                    With _Atrybuty_Statusu
                                        ' The status attribute takes the value just stored in
                                        ' ListaStatusow, so the dictionary and the document agree.
                                        .DodajAtrybut(New JK_Struktury.Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_Status_Dokumentu, .Wartosc = ListaStatusow(_Dokumenty_HA.Dokumenty_HA(_Licznik_ - 1).NumerIDObcegoDokumentu)})
                                        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.IDokumentHaMag, False, .Atrybuty, Form1, True)
                                    End With

                                    ' A second Save writes the status attribute added after the
                                    ' first one.
                                    JK_OPT_Sesja.Save()

                                    Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny, False, "", False, False)
                                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.ZAPISZ_OK, "Zapisano dokument: " & Faktura.NumerPelny, False, False)
                                Catch ex As Exception
                                    JK_Bibliotekax_4._Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)", ex, JK_Funkcje_Graficzne._Tlo.Czerwone20, JK_Funkcje_Graficzne._Ikona.Bląd)
                                    Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
                                    Form1.TSL_Status_Ustaw_Ikone(My.Resources.Uwaga_24x24, True, False)
                                    _Dokument_Do_Zapisu = False
                                End Try

                                Windows.Forms.Application.DoEvents()
                            End If

                            ' In the demo, the loop stops when a new document starts after more
                            ' than 5 rows. With one row per document, 5 documents are saved and
                            ' the loop ends on the 6th row before that document is opened.
                            If Module_JK_Licencja._Czy_Wersja_Demo Then
                                Form_Status_Dodaj_Opis("#CWersja DEMO zapisuje tylko 5 dokumentów!", False, "", False, False)
                                If _Licznik_Dokumentow > 5 Then Exit For
                            End If
                            _Dokument_Do_Zapisu = True

                            JK_Redukuj_Pamiec()

                            ' Must be updated before NumerObcy is set below, which copies this
                            ' value.
                            _Poprzedni_Dokument_NumerPelny = .NumerPelny

                            ' Each document gets its own session, so one Save commits only that
                            ' document. Kontrahenci is re-created from the new session so that
                            ' contractor objects belong to the same session as the document.
                            JK_OPT_Sesja = JK_OPT_Login.CreateSession
                            Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                            Faktury = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag", Nothing)

                            Faktura = Faktury.AddNew()

                            Form_Status_Dodaj_Opis("(" & _Licznik_Dokumentow & " z " & _Ilosc_Dokumentow_HA_ & ") Zakładam dokument do zamówienia: " & .NumerPelny & "...", False, "", False, False)
                            Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.STOPY_16x16, "(" & _Licznik_Dokumentow & " z " & _Ilosc_Dokumentow_HA_ & ") Zakładam dokument do zamówienia: " & vbCrLf & .NumerPelny, False, False)

                            ' Same 308 type that was passed to Oddaj_ATR_Status_by_TrN_NumerObcy
                            ' earlier.
                            Faktura.Rodzaj = 308000
                            Faktura.TypDokumentu = 308
                            ' Holds the row's NumerPelny, through the variable set just above, and
                            ' ties the Optima document to the order number from the file.
                            Faktura.NumerObcy = _Poprzedni_Dokument_NumerPelny

                            Dim heidi As Object
                            ' Picks the active document definition whose symbol equals the
                            ' configured RO symbol. Assigning it to the numerator makes the
                            ' document numbered in that series. If no active definition matches,
                            ' the exception reaches the outer Catch.
                            heidi = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & _Symbol_Dokumentu_RO & "'")
                            CType(Faktura.Numerator, OP_KASBOLib.INumerator).DefinicjaDokumentu = heidi

                            Faktura.DataSprzedazy = .Data_Operacji
                            ' Example: with an issue date of the 1st and the default 10 days,
                            ' DataWys becomes the 11th.
                            Faktura.DataWys = .Data_Wystawienia.AddDays(_Ilosc_dni_WAZN_RESERVACJI_UNTIL_DATE) 'dodaję okres ważności rezerwacji


                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            'Firma platnik ##############################################################################################
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            If .Platnik.Nip & "" <> "" Then
                                'wyszukiwanie płatnika
                                Try
                                    ' Item throws when nothing matches, and that exception drives
                                    ' the fallbacks below: first NIP, then a contractor code equal
                                    ' to the NIP, and finally a new contractor. Quotes in the NIP
                                    ' are doubled so the filter string stays valid.
                                    KontrahentPlatnik = Kontrahenci.Item("Knt_Nip = '" & .Platnik.Nip.Replace("'", "''") & "'")
                                    Faktura.Podmiot = KontrahentPlatnik
                                Catch ex As Exception
                                    Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex.Message, False, "", False)
                                    'nie znalazł kontrahenta po NIP (to szukam po Akronimi)
                                    Try
                                        KontrahentPlatnik = Kontrahenci.Item("Knt_Kod = '" & .Platnik.Nip.Replace("'", "''") & "'")
                                        Faktura.Podmiot = KontrahentPlatnik
                                    Catch ex2 As Exception
                                        Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex2.Message, False, "", False)
                                        Form_Status_Dodaj_Opis("#P     dodaję kontrahenta: " & .Platnik.Nip & " " & .Platnik.Nazwa1, False, "", False, False)
                                        Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.Dodaj_Knt_24x24, "dodaję kontrahenta: " & .Platnik.Nip & vbCrLf & .Platnik.Nazwa1, False, False)

                                        'Dodaję kontrahenta w trybie cichym !!!!!
                                        Dim Kontrahent As CDNHeal.Kontrahent
                                        ' Creates the payer from the row's data and copies its
                                        ' Export value onto the document. When that value is 10,
                                        ' RozliczamPodatekWOSS is also set to 1.
                                        Kontrahent = JK_OPT_Dodaj_KNT(JK_OPT_Login, JK_OPT_Sesja, .Platnik, False, True)
                                        Faktura.Export = Kontrahent.Export
                                        If Kontrahent.Export = 10 Then Faktura.RozliczamPodatekWOSS = 1
                                        'Ponownie szukam i staram się przepisać.
                                        Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                                        ' The contractor is fetched again through a new collection
                                        ' by its Akronim, so the document references the record as
                                        ' stored in this session.
                                        KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & Kontrahent.Akronim & "' ")

                                        Faktura.Podmiot = KontrahentPlatnik
                                    End Try
                                End Try
                            Else
                                ' A row without a payer NIP is always assigned to the one-time
                                ' contractor, and no lookup by name is done.
                                KontrahentPlatnik = Kontrahenci.Item(" Knt_Kod = '" & _Kontrahent_jednorazowy & "' ")
                                Faktura.Podmiot = KontrahentPlatnik
                            End If

                            ' Only the name and address copied onto this document are replaced.
                            ' The contractor record found or created above stays as it was.
                            If _Nadpisuj_Platnika_z_Optima Then
                                'W sytuacjach, gdy aplikacja ma przesłane dane na temat płatnika inne niż te wyekstrahowane rozbijane przez
                                'program, dopisujemy liniowo wszelkie teksty do wszystkich parametrów adresowych.
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Dane kontrahenta z ROZ <<- Faktura.*****
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                                Faktura.PodNazwa1 = .Platnik.Nazwa1
                                Faktura.PodNazwa2 = .Platnik.Nazwa2
                                Faktura.PodNazwa3 = .Platnik.Nazwa3

                                ' Appending "" turns a Nothing value into an empty string before
                                ' it is assigned.
                                Faktura.PodAdres.Kraj = .Platnik.Adres.Kraj & ""
                                Faktura.PodAdres.Miasto = .Platnik.Adres.Miasto & ""
                                Faktura.PodAdres.KodPocztowy = .Platnik.Adres.KodPocztowy & ""
                                Faktura.PodAdres.Ulica = .Platnik.Adres.Ulica & ""

                            End If


                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            'Odbiorca ############################################################################################
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            If .Odbiorca.Nip & "" <> "" Then
                                'wyszukiwanie odbiorcy
                                Try
                                    ' Unlike the payer, a receiver NIP that is not found never
                                    ' creates a contractor. The Catch falls back to the one-time
                                    ' contractor.
                                    KontrahentOdbiorca = Kontrahenci.Item("Knt_Nip = '" & .Odbiorca.Nip.Replace("'", "''") & "'")
                                    Faktura.Odbiorca = KontrahentOdbiorca
                                Catch ex As Exception
                                    KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & _Kontrahent_jednorazowy & "' ")
                                    Faktura.Odbiorca = KontrahentOdbiorca
                                End Try
                            Else
                                'Jeżeli nazwy firm sa różne to nie zapisuję kontrahenta jako ten sam (gdyż mogą być takie same adresy i różne firmy)

                                If .Platnik.Nazwa1 <> .Odbiorca.Nazwa1 Then
                                    KontrahentOdbiorca = Kontrahenci.Item(" Knt_Kod = '" & _Kontrahent_jednorazowy & "' ")
                                Else
                                    KontrahentOdbiorca = KontrahentPlatnik
                                End If

                                Faktura.Odbiorca = KontrahentOdbiorca
                            End If

                            If _Nadpisuj_Odbiorce_z_Optima Then
                                'W sytuacjach, gdy aplikacja ma przesłane dane na temat odbiorcy inne niż te wyekstrahowane rozbijane przez
                                'program, dopisujemy liniowo wszelkie teksty do wszystkich parametrów adresowych.

                                Faktura.OdbNazwa1 = .Odbiorca.Nazwa1
                                Faktura.OdbNazwa2 = .Odbiorca.Nazwa2
                                Faktura.OdbNazwa3 = .Odbiorca.Nazwa3

                                Faktura.OdbAdres.Kraj = .Odbiorca.Adres.Kraj & ""
                                Faktura.OdbAdres.Miasto = .Odbiorca.Adres.Miasto & ""
                                Faktura.OdbAdres.KodPocztowy = .Odbiorca.Adres.KodPocztowy & ""
                                Faktura.OdbAdres.Ulica = .Odbiorca.Adres.Ulica & ""

                                ' The receiver's NIP is written as an EU VAT number. The country
                                ' code from JK_Oddaj_Kraj_UE_ISO is applied only when it is not
                                ' blank, so an unmatched country leaves OdbNipKraj unchanged.
                                Faktura.OdbNipE = .Odbiorca.Nip & ""
                                Dim _Kraj_Nip_E = JK_Oddaj_Kraj_UE_ISO(Faktura.OdbAdres.Kraj)
                                If _Kraj_Nip_E.Trim <> "" Then Faktura.OdbNipKraj = _Kraj_Nip_E.Trim

                            End If

                            ' For documents with Export 10, a receiver with no NIP country takes
                            ' the payer's. The phone and email below are copied on every document,
                            ' whatever the override setting.
                            If Faktura.Export = 10 And Faktura.OdbNipKraj = "" Then Faktura.OdbNipKraj = Faktura.PodNipKraj
                            Faktura.OdbTelefon = .Odbiorca.Adres.Telefon & ""
                            Faktura.OdbEmail = .Odbiorca.Adres.Email & ""

                            Form_Status_Dodaj_Opis("#S     Wybrany odbiorca: " & "[" & Faktura.Podmiot.Akronim & "] " & Faktura.Podmiot.Nazwa1, False, "", False, False)
                            ' Currency is set only for a symbol other than PLN or blank, looked up
                            ' among currencies that are not marked Nieaktualizowana. Otherwise the
                            ' document keeps its default currency.
                            If IsNothing(.Waluta) = False AndAlso (.Waluta.Trim <> "PLN" And .Waluta.Trim <> "") Then Faktura.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Nieaktualizowana = 0 and WNa_Symbol='" & .Waluta.Replace("'", "''") & "'")

                            'Forma płatności----------------------------------#######################################################################################
                            '-----------------------------------------------------------------------------------------------------------------------------------

                            If IsNothing(.FormaPlat) = False AndAlso (.FormaPlat.Trim <> "") Then
                                ' Three attempts in order: the file's value as an active form
                                ' name, then its mapped name, then the default form. Example:
                                ' "Przelew bankowy" is not a form name, so the map gives PRZELEW
                                ' and that name is looked up.
                                Try
                                    Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & .FormaPlat.Replace("'", "''") & "'")
                                Catch ex As Exception
                                    Try
                                        ' Item on the Dictionary throws for an unmapped value,
                                        ' which moves on to the default form.
                                        Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & _Mapowanie_Form_Platnosci_KEY_VALUE.Item(.FormaPlat.ToUpper.Trim) & "'")
                                    Catch ex3 As Exception
                                        Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & _Forma_Platnosci & "'")
                                    End Try
                                End Try
                            Else
                                ' A blank or missing value goes straight to the default form. If
                                ' the default name itself does not exist, the exception reaches
                                ' the outer Catch.
                                Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & _Forma_Platnosci & "'")
                            End If

                            Faktura.TypNB = 2 'Liczę od brutto
                            Form_Status_Dodaj_Opis("#S     dokument liczony od : " & IIf(Faktura.TypNB = 2, "brutto", "netto"), False, "", False, False)
                            'opis dokumentu


                            Faktura.Uwagi = .Opis


                            'Dopisywani eatrybutu Auto - kod importu
                            Dim _Atrybuty_Aplikacji As New JK_Struktury.Atrybuty_Class
                            With _Atrybuty_Aplikacji
                                ' Stores the importing assembly's name with its version in
                                ' brackets, so imported documents can be told apart in Optima.
                                .DodajAtrybut(New JK_Struktury.Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_Aplikacja, .Wartosc = My.Application.Info.AssemblyName & " [v. " & My.Application.Info.Version.ToString & "]"})
                                JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.IDokumentHaMag, False, .Atrybuty, Form1, False)

                            End With

                            ' Adds the row's own header attributes. The splitting flag read from
                            ' the settings is passed through to the helper.
                            JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.IDokumentHaMag, _Zakladaj_wiele_atrybutow, .Atrybuty, Form1, False)
                        End If


                        '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
                        'Pozycje dokumentu Handlowego ----------------------------------------------------------------------------

                        Form_Status_Dodaj_Opis("#SWybrany kraj:" & Faktura.PodNumerNIP.NIPKraj & " : " & Faktura.PodNipKraj & " ; " & Faktura.OdbNumerNIP.NIPKraj & " : " & Faktura.OdbNipKraj, False, "", False, False)

                        ' Every row's lines go into the currently open Faktura. A failure on any
                        ' row marks the whole document as not to be saved, and it is dropped when
                        ' the next document starts or at the end.
                        If JK_OPT_Dodaj_Pozycje_HA(JK_OPT_Sesja, Faktura, .Pozycje.ToArray(), Form1, _Zakladaj_wiele_atrybutow_Pozycje, False) = False Then _Dokument_Do_Zapisu = False

                    End With
                Next

                'zapisanie gotowego dokumentu do Optimy ----(jeżeli nie ma błędów)---------------------------------------

                If IsNothing(JK_OPT_Sesja) = False And _Dokument_Do_Zapisu Then
                    Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)
                    Faktura.Bufor = IIf(_Czy_Zapisywać_dokumenty_do_Bufora, 1, 0)

                    Try
                        JK_OPT_Sesja.Save()
                        'Zapisywanie gotowego dokumentu do Optimy 

                        ListaStatusow(_Dokumenty_HA.Dokumenty_HA(_Licznik_ - 1).NumerIDObcegoDokumentu) = IIf(Faktura.Bufor = 1, _Status_Dokumentu_Bufor, _Status_Dokumentu_Zatwierdzony)
                        Dim _Atrybuty_Statusu As New JK_Struktury.Atrybuty_Class
                        With _Atrybuty_Statusu
                            .DodajAtrybut(New JK_Struktury.Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_Status_Dokumentu, .Wartosc = ListaStatusow(_Dokumenty_HA.Dokumenty_HA(_Licznik_ - 1).NumerIDObcegoDokumentu)})
                            JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura, JK_OPT_Dodaj_Atrybut_Do_Obiektu_HA_Enum_TypObiektu.IDokumentHaMag, False, .Atrybuty, Form1, True)
                        End With
                        JK_OPT_Sesja.Save()

                        Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny, False, "", False, False)
                        Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.ZAPISZ_OK, "Zapisano dokument: " & Faktura.NumerPelny, False, False)
                    Catch ex As Exception
                        JK_Bibliotekax_4._Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)", ex, JK_Funkcje_Graficzne._Tlo.Czerwone20, JK_Funkcje_Graficzne._Ikona.Bląd)
                        Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
                        Form1.TSL_Status_Ustaw_Ikone(My.Resources.Uwaga_24x24, True, False)
                    End Try
                End If


                ' The final icon reflects errors first, then warnings, then success, using the
                ' counters gathered during this run.
                Form_Status_Dodaj_Opis("Koniec importu.", False, "", False, False)

                If Form_Status_Bledow > 0 Then
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.META_CZERWONA_16x16, "Koniec importu z błędami!", False, False)

                ElseIf Form_Status_Ostrzezen > 0 Then
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.META_Pomaranczowa_16x16, "Koniec importu z ostrzeżeniami!", False, False)

                Else
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.META_ZIELONA_32x32, "Koniec importu.", False, False)

                End If

                _OK = True
                Return _OK

            Else
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca, My.Resources.META_CZERWONA_32x32, "Koniec importu (z błędami).", False, False)
            End If

        Catch ex As Exception
            ' Any exception that escapes the per-document handling ends the import here, and the
            ' function returns False.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!", ex, JK_Funkcje_Graficzne._Tlo.Czerwone20, JK_Funkcje_Graficzne._Ikona.Bląd)
        End Try

        Try
            ' Logout errors are swallowed, so the function still returns _OK.
            Wylogowanie(Nothing, False)
        Catch exx As Exception
        End Try

        Return _OK
    End Function

End Module
