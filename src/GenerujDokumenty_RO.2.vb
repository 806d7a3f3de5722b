Imports CDNBase
Imports CDNHeal
Imports CDNHlmn
Imports CDNTwrb1
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Reduktor_Pamieci
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports OP_KASBOLib
Imports Zasoby = JK_Import_RO_Woocommerce.My.Resources.Resources

''' <summary>
''' Registers the settings of an order import and runs that import, which turns rows of order data
''' into Optima documents of type 308 under the symbol chosen in those settings.
''' MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO registers each setting under a
''' label, and Generuj_Dokumenty_RO1 reads every value back by that same label through
''' JK_Rejestry.Rejestr_Odczytaj. The import reads its rows from the module field _Dokumenty_HA,
''' records each order's status in ListaStatusow, and runs the admission check and the optional
''' duplicate check. It then walks the rows and opens a fresh session and document whenever the
''' order number changes. Each finished document is saved, given a status attribute and saved again,
''' and the public fields Faktura, Kontrahenci and the two contractor fields describe the document
''' currently being built.
''' </summary>
Module GenerujDokumenty_RO


    ''' <summary>
    ''' Module-level state for one import. Faktura and the collections are replaced for each
    ''' document, so they are meaningful only during a run.
    ''' </summary>
    Public Faktury As CDNHlmn.DokumentyHaMag
    ''' <summary>
    ''' The document under construction. Faktury.AddNew replaces it at each new order number, and
    ''' every later row of that order adds its positions to it until the number changes again or the
    ''' rows run out.
    ''' </summary>
    Public Faktura As CDNHlmn.IDokumentHaMag
    ''' <summary>
    ''' Contractor collection of the current session, queried with filter strings such as "Knt_Nip =
    ''' '...'" or "Knt_Kod = '...'". It is recreated with every new session and again right after a
    ''' contractor is created.
    ''' </summary>
    Public Kontrahenci As CDNBase.ICollection
    ''' <summary>
    ''' Payer chosen for the current document. It is also reused as the recipient when the recipient
    ''' has no NIP and both first name lines are equal.
    ''' </summary>
    Public KontrahentPlatnik As CDNHeal.IKontrahent
    ''' <summary>
    ''' Recipient chosen for the current document: found by NIP, taken over from the payer, or set
    ''' to the one-off contractor.
    ''' </summary>
    Public KontrahentOdbiorca As CDNHeal.IKontrahent
    Public Towary As CDNTwrb1.Towary
    Public Towar As CDNTwrb1.Towar
    ''' <summary>
    ''' Stays filled after a run and is replaced at the start of the next one.
    ''' </summary>
    Public ListaStatusow As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rows to import. Each row carries the order number NumerPelny, the foreign order ID, a
    ''' status, payer and recipient data, positions and attributes, and consecutive rows with the
    ''' same NumerPelny become one document.
    ''' </summary>
    Public _Dokumenty_HA As JK_Struktury.Dokumenty_HA_Class


    ''' <summary>
    ''' Wykona wszystkie niezbędne procedury dodające dodatkowe parametry programu
    ''' </summary>
    ''' <remarks></remarks>
    Sub MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()

        ' Each label registered here is also the key read back by Rejestr_Odczytaj in
        ' Generuj_Dokumenty_RO1. The two texts must stay identical.
        MyApp_Par_Dodatkowe.AddNew("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>",
            "Tak",
            "Wspólne",
            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
            New String() {"Tak", "Nie"})

        ' Read into Zakladaj_Wiele_Atrybutow_Dokumentu and passed as the split flag only when the
        ' file's own document attributes are attached; the application-name and status attributes
        ' are attached with that flag set to False.
        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>",
            "Tak",
            "Wspólne",
            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
            New String() {"Tak", "Nie"})

        ' Read into Zakladaj_Wiele_Atrybutow_Pozycji and handed to JK_OPT_Dodaj_Pozycje_HA with
        ' every row's positions.
        MyApp_Par_Dodatkowe.AddNew("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>",
            "Tak",
            "Wspólne",
            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
            New String() {"Tak", "Nie"})


        ' With "Tak", Kontrola_Duplikacji_RO_TrN_NumerObcy runs after the admission check and
        ' before any document is created; with any other value it is skipped entirely.
        MyApp_Par_Dodatkowe.AddNew("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>",
            "Tak",
            "Wspólne",
            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
            New String() {"Tak", "Nie"})

        ' Decides the Bufor value written to each document just before its first save, and through
        ' that value which of the two status settings further down is recorded for the order.
        MyApp_Par_Dodatkowe.AddNew("Czy zapisywać dokumenty do Bufora <Tak/Nie>",
            "Tak",
            "Wspólne",
            JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
            New String() {"Tak", "Nie"})

        ' Used as a Knt_Kod filter for a payer without NIP and for the recipient fallbacks, so
        ' those cases depend on a contractor with this code existing in the database.
        MyApp_Par_Dodatkowe.AddNew("Kod kontrahenta jednorazowego",
                                   "!NIEOKREŚLONY!",
                                   "Nagłówek dokumentu")

        ' Settings whose label starts with "Nazwa kolumny" store a column name of the input data,
        ' with the default given as the second argument; this one names the order number column.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Nr zamówienia",
                                   "OrderKey",
                                   "Nagłówek dokumentu")

        ' Column holding the order's ID, kept in the same header group.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny NrID zamówienia",
                                   "Order_Id",
                                   "Nagłówek dokumentu")

        ' Column holding the sale date.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Data sprzedaży",
                                   "Order_Date",
                                   "Nagłówek dokumentu")

        ' Column holding the currency symbol; the import treats an empty symbol or "PLN" as the
        ' document's default currency.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Waluta",
                                   "Currency",
                                   "Nagłówek dokumentu")


        ' Column holding the payment method name, which the import matches against active payment
        ' forms, then against the mapping, then falls back to the default form.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Metoda płatności",
                                   "Payment_Method",
                                   "Nagłówek dokumentu")

        ' Read into Wazne_dni_Rezerwacji and added with AddDays to each order's issue date to
        ' produce DataWys.
        MyApp_Par_Dodatkowe.AddNew("Na ile dni ustawić ważność rezerwacji zamówienia",
                                   "10",
                                   "Nagłówek dokumentu")

        ' Upper-cased when read and used three ways: as the DDf_Symbol filter for the numbering
        ' definition, and as an argument to both the status lookup and the duplicate check.
        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu RO",
                                   "RO",
                                   "Nagłówek dokumentu")

        ' Last fallback for the payment form and the only one used when the file gives none; the
        ' text goes straight into an FPl_Nazwa filter over active forms.
        MyApp_Par_Dodatkowe.AddNew("Domyślna forma płatności",
                                   "przelew",
                                   "Nagłówek dokumentu")

        ' Read back as '#'-separated "from;to" pairs; each pair needs a ';'.
        MyApp_Par_Dodatkowe.AddNew("Mapowanie form płatności",
                                   "przelew bankowy;przelew#zapłata przelewem;przelew",
                                   "Nagłówek dokumentu")

        ' Semicolon-separated, and passed whole to Kontrola_Dopuszczenia_Dokumentu_Do_Importu.
        MyApp_Par_Dodatkowe.AddNew("Lista statusów dokumentów powodujących pominięcie dokumentu podczas importu",
                                   "wc-pending;wc-on-hold;wc-cancelled",
                                   "Nagłówek dokumentu")

        ' Written into ListaStatusow and into the status attribute after a document is saved with
        ' Bufor = 1.
        MyApp_Par_Dodatkowe.AddNew("Ustaw ten status dla nowego RO w buforze",
                                   "wc-checkout-draft",
                                   "Nagłówek dokumentu")

        ' Written the same way after a document is saved with Bufor = 0.
        MyApp_Par_Dodatkowe.AddNew("Ustaw ten status dla nowego RO NIE w buforze (zatwierdzonego)",
                                   "wc-processing",
                                   "Nagłówek dokumentu")


        ' The attribute with this code receives the assembly name and version on every new
        ' document; the same code is passed to the status lookup and to the duplicate check.
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu z nazwą aplikacji importującej",
                                   "Aplikacja",
                                   "Nagłówek dokumentu (atrybut)")

        ' Code of the attribute that the status lookup reads and that every saved document
        ' receives with its new status.
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu ze statusem dokumentu",
                                   "Status",
                                   "Nagłówek dokumentu (atrybut)")

        ' Column holding the order notes.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Opis zamówienia",
                                   "Order_Notes",
                                   "Nagłówek dokumentu (atrybut)")

        ' Column holding the order status.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Status zamówienia",
                                   "Order_Status",
                                   "Nagłówek dokumentu (atrybut)")

        ' Column whose value 1 marks, according to its label, an order that wants an invoice.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Faktura (1 = Tak)",
                                   "Faktura",
                                   "Nagłówek dokumentu (atrybut)")

        ' Semicolon-separated list of extra columns turned into document attributes; the default
        ' puts a space after each semicolon.
        MyApp_Par_Dodatkowe.AddNew("Dodatkowe atrybuty (rozdzielone średnikiem)",
                                   "P24_order_id; P24_order_session_id; Paczkomat_kod; Express",
                                   "Nagłówek dokumentu (atrybut)")



        ' Payer columns follow, grouped under "Dane płatnika" together with the payer overwrite
        ' switch.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Email",
                                   "Billing_Email",
                                   "Dane płatnika")

        ' Column holding the payer's phone number.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Telefon",
                                   "Billing_Phone",
                                   "Dane płatnika")

        ' Column holding the payer's first name.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Imię",
                                   "Billing_First_Name",
                                   "Dane płatnika")

        ' Column holding the payer's last name.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Nazwisko",
                                   "Billing_Last_Name",
                                   "Dane płatnika")

        ' Column holding the payer's company name.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Nazwa firmy",
                                   "Billing_Company",
                                   "Dane płatnika")

        ' Column holding the payer's NIP, which drives the contractor lookup in the import.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik NIP",
                                   "Billing_NIP",
                                   "Dane płatnika")

        ' Column holding the payer's city.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Miasto",
                                   "Billing_City",
                                   "Dane płatnika")

        ' Column holding the payer's postal code.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Kod Pocztowy",
                                   "Billing_Postcode",
                                   "Dane płatnika")

        ' Column holding the payer's street address.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Adres",
                                   "Billing_Address",
                                   "Dane płatnika")

        ' Column holding the payer's country.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Płatnik Kraj",
                                   "Billing_Country",
                                   "Dane płatnika")

        ' With "Tak", the names and address read from the file replace those the document copied
        ' from the payer contractor; the contractor choice and NIP stay as they were.
        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>",
                                   "Nie",
                                   "Dane płatnika",
                                   JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
                                   New String() {"Tak", "Nie"})

        ' Recipient columns follow, grouped under "Dane odbiorcy".
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Telefon",
                                   "Shipping_Phone",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Email",
                                   "Shipping_Email",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Imię",
                                   "Shipping_First_Name",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Nazwisko",
                                   "Shipping_Last_Name",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Nazwa firmy",
                                   "Shipping_Company",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Miasto",
                                   "Shipping_City",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Kod Pocztowy",
                                   "Shipping_Postcode",
                                   "Dane odbiorcy")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Adres",
                                   "Shipping_Address",
                                   "Dane odbiorcy")

        ' Column holding the recipient's country, which the import also converts to an EU ISO code
        ' when the recipient overwrite is on.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Odbiorca Kraj",
                                   "Shipping_Country",
                                   "Dane odbiorcy")

        ' With "Tak", the recipient's names, address and NIP from the file replace the document's
        ' copy, and a NIP country code is derived from the country text.
        MyApp_Par_Dodatkowe.AddNew("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>",
                                   "Nie",
                                   "Dane odbiorcy",
                                   JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.TypBoolean,
                                   New String() {"Tak", "Nie"})

        ' Position columns start here: product code, price, quantity and VAT rate, grouped under
        ' "Pozycje dokumentu".
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Kod towaru",
                                  "Sku",
                                  "Pozycje dokumentu")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Cena",
                                  "Item_Price",
                                  "Pozycje dokumentu")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Ilość",
                                  "Qty",
                                  "Pozycje dokumentu")

        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny stawka VAT",
                                  "VAT_rate",
                                  "Pozycje dokumentu")


        ' Column holding the order's shipping cost.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Koszt wysyłki",
                                   "Order_Shipping",
                                   "Pozycje dokumentu")

        ' Column holding the shipping method name.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Nazwa wysyłki",
                                  "Shipping_Method_Title",
                                  "Pozycje dokumentu")

        ' Column holding the front image address, kept among position attributes.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Product_image_front",
                                  "Product_image_front",
                                  "Pozycje dokumentu (atrybut)")

        ' Column holding the back image address, also kept among position attributes.
        MyApp_Par_Dodatkowe.AddNew("Nazwa kolumny Product_image_back",
                                  "Product_image_back",
                                  "Pozycje dokumentu (atrybut)")

        ' Semicolon-separated list of extra position columns turned into position attributes.
        MyApp_Par_Dodatkowe.AddNew("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)",
                                  "GRAWER_PEN_PRZOD; GRAWER_PEN_TYL; GRAWER_NA_PUD_PRZOD; GRAWER_NA_PUD_TYL; KOLOR_MALOWANIA; RODZAJ_PENDRIVE; POJEMNOSC_USB",
                                  "Pozycje dokumentu (atrybut)")

        ' Text to remove from the front image address, grouped under "Oczyszczanie danych".
        MyApp_Par_Dodatkowe.AddNew("Usuń tekst z adresu zdjęcia (product_image_front)",
                                                                "https://shop.example/wp-content/uploads/configurator-order/",
                                                                "Oczyszczanie danych")

        ' Text to remove from the back image address.
        MyApp_Par_Dodatkowe.AddNew("Usuń tekst z adresu zdjęcia (product_image_back)",
                            "https://shop.example/wp-content/uploads/configurator-order/",
                            "Oczyszczanie danych")

    End Sub

    ''' <summary>
    ''' Generuje dokumenty importowe, v.2010.11.03
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Generuj_Dokumenty_RO1(Optional ByVal Forma_Wolajaca As _
                                      Form_Pusta = Nothing) As Boolean
        ' Returns True only when login succeeds and the loop completes. A failed login or a caught
        ' exception returns False.
        Dim Dokument_temp As Dokument_HA_Class
        ' Stays False unless the row loop and the final save step run to their end.
        Dim Wynik As Boolean = False
        Dim Rodzaj_module As String
        '*** Rozpoczynam formatkę statusu
        Form_Status_Kasuj_Poprzedne_Statusy()

        Try

            Rodzaj_module = "KB;HA"
            ' JK_OPT_Login is used to create sessions right after this call, so a True result must
            ' leave it ready; on False the import is skipped and the red end icon is shown.
            If JK_CDN_Logowanie_OPT(Rodzaj_module, Nothing, New CDNBase.ApplicationClass, JK_OPT_Login, False, Nothing, False) Then

                ' Counts rows, not orders; it feeds the progress text and the demo limit.
                Dim Zmienna_Licznik As Integer = 0
                ' Order number of the open document. It starts empty, so the first row opens a
                ' document unless its NumerPelny is empty too.
                Dim Nr_zamówienia As String = ""
                ' Foreign ID of the open document, used as the ListaStatusow key when that
                ' document is saved.
                Dim Numer_ID_Zapisywanego As String = ""
                ' Set False when adding a row's positions fails, checked before every save, and
                ' reset to True for each new order.
                Dim _Dokument_Do_Zapisu = True
                ' Boolean settings are true only for "Tak" in any letter case, with surrounding
                ' spaces ignored. Any other value counts as "Nie".
                Dim Generujemy_bufor As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy zapisywać dokumenty do Bufora <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"
                Dim Domyslny_Kod_Kontrahenta_Rozliczeniowego As String = JK_Rejestry.Rejestr_Odczytaj("Kod kontrahenta jednorazowego", False).ToString.Trim
                Dim Zakladaj_Wiele_Atrybutow_Dokumentu As Boolean = JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów dokumentu jeżeli wartość jest dłuższa niż 1024 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"
                Dim Zakladaj_Wiele_Atrybutow_Pozycji As Boolean = JK_Rejestry.Rejestr_Odczytaj("Zakładaj wiele atrybutów pozycji jeżeli wartość jest dłuższa niż 100 znaków <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"
                ' The stored text is converted implicitly. A non-numeric value throws and ends the
                ' import through the outer Catch.
                Dim Wazne_dni_Rezerwacji As Integer = JK_Rejestry.Rejestr_Odczytaj("Na ile dni ustawić ważność rezerwacji zamówienia", False).ToString.Trim
                ' Goes into the FPl_Nazwa filter trimmed but not upper-cased, unlike the mapped
                ' names.
                Dim Domyślna_forma_platnosci As String = JK_Rejestry.Rejestr_Odczytaj("Domyślna forma płatności", False).ToString.Trim

                Dim Kontrola_istnienia_zamowienia As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy kontrolować istnienie zamówienia (sprawdzenie: Nr.zamówienia) <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"

                Dim _Dokument_Symbol_RO = JK_Rejestry.Rejestr_Odczytaj("Symbol dokumentu RO", False).ToString.Trim.ToUpper

                Dim _Kod_atrybutu_nazwa_Aplikacji_Importujacej = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu z nazwą aplikacji importującej", False).ToString.Trim
                Dim _Kod_atrybutu_nazwa_Statusu_Dokumentu = JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu ze statusem dokumentu", False).ToString.Trim

                Dim _Lista_Statusow_pomin_dokument = JK_Rejestry.Rejestr_Odczytaj("Lista statusów dokumentów powodujących pominięcie dokumentu podczas importu", False).ToString.Trim
                Dim _Status_Dokumentu_Bufor = JK_Rejestry.Rejestr_Odczytaj("Ustaw ten status dla nowego RO w buforze", False).ToString.Trim
                Dim _Status_Dokumentu_Nie_Bufor = JK_Rejestry.Rejestr_Odczytaj("Ustaw ten status dla nowego RO NIE w buforze (zatwierdzonego)", False).ToString.Trim

                ' Maps an upper-cased payment name from the file to the payment form name to look
                ' up.
                Dim _Zmapowane_formy_platnosci As New Dictionary(Of String, String)
                ' Entries are separated by '#', each written as "file name;Optima name". Both
                ' parts are trimmed and upper-cased, and the first entry for a key wins. An entry
                ' without ';' makes index 1 throw. With the default, "Przelew bankowy" maps to
                ' "PRZELEW".
                Dim _Tablica_mapowania_form_platnosci = JK_Rejestry.Rejestr_Odczytaj("Mapowanie form płatności", False).ToString.Split("#")
                ' With the default setting the loop produces two entries, "PRZELEW BANKOWY" and
                ' "ZAPŁATA PRZELEWEM", both mapping to "PRZELEW".
                For Each _Tablica_mapowania_form_platnosci_Element In _Tablica_mapowania_form_platnosci
                    Dim _Mapowanie As String() = _Tablica_mapowania_form_platnosci_Element.Split(";")
                    If Not _Zmapowane_formy_platnosci.ContainsKey(_Mapowanie(0).ToUpper.Trim) Then
                        _Zmapowane_formy_platnosci.Add(_Mapowanie(0).ToUpper.Trim, _Mapowanie(1).ToUpper.Trim)
                    End If
                Next


                Dim Czy_napisywac_dane_Nabywcy_Z_Optimy_informacja_z_pliku As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Płatnika z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"
                Dim Czy_napisywac_dane_Odbiorcy_Z_Optimy_informacja_z_pliku As Boolean = JK_Rejestry.Rejestr_Odczytaj("Czy napisywać dane Odbiorcy z Optimy informacją z pliku <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK"

                '*** 
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                ' The contractor collection from this temporary session is replaced as soon as the
                ' first document opens its own session.
                Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                ' Cleared right after the collection is created, so the loop's first pass finds no
                ' session and saves nothing before a document exists.
                JK_OPT_Sesja = Nothing
                '***

                '*** Wczytanie Dodatkowych Statusów Dokumentów
                Oddaj_ATR_Status_by_TrN_NumerObcy(_Dokumenty_HA,
                                                  _Kod_atrybutu_nazwa_Statusu_Dokumentu,
                                                  _Dokument_Symbol_RO,
                                                  308,
                                                  _Kod_atrybutu_nazwa_Aplikacji_Importujacej,
                                                  My.Forms.Form1)


                ' Rebuilt on every run, keyed by the foreign order ID, with the order's current
                ' status as the value. Orders that are saved end up holding the buffer or approved
                ' status from the settings.
                ListaStatusow = New Dictionary(Of String, String)
                ' Filled from every row before the admission and duplicate checks run.
                For i = 0 To _Dokumenty_HA.Dokumenty_HA.Count - 1
                    Dokument_temp = _Dokumenty_HA.Dokumenty_HA(i)
                    ' Dictionary.Add throws on a repeated foreign ID, which ends the whole import
                    ' through the outer Catch.
                    ListaStatusow.Add(Dokument_temp.NumerIDObcegoDokumentu, Dokument_temp.StatusDokumentu)
                Next i

                ' Receives the whole skip list as one semicolon-separated string.
                Kontrola_Dopuszczenia_Dokumentu_Do_Importu(_Dokumenty_HA,
                                                           _Lista_Statusow_pomin_dokument,
                                                           My.Forms.Form1)

                ' The duplicate check against existing documents runs only when this setting is
                ' on.
                If Kontrola_istnienia_zamowienia = True Then

                    Kontrola_Duplikacji_RO_TrN_NumerObcy(False,
                                                     _Dokumenty_HA,
                                                     _Dokument_Symbol_RO,
                                                     _Kod_atrybutu_nazwa_Aplikacji_Importujacej,
                                                     My.Forms.Form1,
                                                     "")

                End If

                ' Rows are grouped by NumerPelny only while they are adjacent. A change of number
                ' saves the open document and starts a new one, so rows of one order split by
                ' another order produce two documents.
                For i = 0 To _Dokumenty_HA.Dokumenty_HA.Count - 1


                    Dokument_temp = _Dokumenty_HA.Dokumenty_HA(i)
                    ' Incremented before the order-change test, so the progress text shows the
                    ' position of the row that opens the document.
                    Zmienna_Licznik += 1
                    ' True for the first row and at each change of order number; further rows of
                    ' the same order skip the header setup and only add positions.
                    If Nr_zamówienia <> Dokument_temp.NumerPelny Then
                        '*** Zapisuję poprzedni Dokument
                        If Not IsNothing(JK_OPT_Sesja) And _Dokument_Do_Zapisu = True Then
                            '*** Zapisywanie sesji
                            Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)
                            ' Shows the save icon on the calling form's status bar while the
                            ' document is written.
                            TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                        Zasoby.Zapisz_do_Optimy_24x24,
                                                        "Zapisuję dokument do bazy...",
                                                        False,
                                                        False)
                            ' Lets the window repaint the status text before the save starts.
                            System.Windows.Forms.Application.DoEvents()

                            ' 1 keeps the document in the buffer as a draft and 0 saves it
                            ' approved. The same value also decides which status is recorded.
                            Faktura.Bufor = IIf(Generujemy_bufor = True, 1, 0)
                            ' A failure in either save or in the attribute step is reported here,
                            ' and the loop then carries on with the next order.
                            Try
                                ' The first save writes the document, so it has a number before it
                                ' takes the status attribute.
                                JK_OPT_Sesja.Save()
                                '*** Generowanie atrybutów Dokumentu
                                ListaStatusow.Item(Numer_ID_Zapisywanego) = IIf(Faktura.Bufor = 1,
                                                                                _Status_Dokumentu_Bufor,
                                                                                _Status_Dokumentu_Nie_Bufor)
                                ' A separate attribute list holding only the status attribute,
                                ' keyed by the status code setting.
                                Dim Atrybuty_temp2 As Atrybuty_Class = New Atrybuty_Class
                                Atrybuty_temp2.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_nazwa_Statusu_Dokumentu,
                                                            .Wartosc = ListaStatusow.Item(Numer_ID_Zapisywanego)})


                                ' The split flag is False, and unlike the header call the last
                                ' argument is True.
                                JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                              Nothing,
                                                              False,
                                                              Atrybuty_temp2.Atrybuty,
                                                              My.Forms.Form1,
                                                              True)

                                ' Persists the status attribute attached after the first save. If
                                ' this one throws, ListaStatusow already holds the new status.
                                JK_OPT_Sesja.Save()

                                ' By now Faktura.NumerPelny holds the number given by the
                                ' numbering definition.
                                Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny, False, "", False, False)
                                TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                            Zasoby.ZAPISZ_OK,
                                                            "Zapisano dokument: " & Faktura.NumerPelny,
                                                            False,
                                                            False)

                            Catch ex As Exception
                                ' Logs the save error with a warning icon, and the next lines put
                                ' the same message on Form1's status bar.
                                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)",
                                                                 ex,
                                                                 _Tlo.Bez_Zmian,
                                                                 _Ikona.Uwaga_Wykrzyknik_16x16)

                                My.Forms.Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
                                My.Forms.Form1.TSL_Status_Ustaw_Ikone(Zasoby.Uwaga_24x24,
                                                                      True,
                                                                      False)

                                _Dokument_Do_Zapisu = False
                            End Try
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        ' Zmienna_Licznik counts rows, not orders, and is checked only when a new
                        ' order starts. The demo therefore stops at the first new order reached
                        ' after the fifth row.
                        If _Czy_Wersja_Demo = True Then
                            ' In the demo this message is logged at every new order, not just
                            ' once.
                            Form_Status_Dodaj_Opis("#CWersja DEMO zapisuje tylko 5 dokumentów!", False, "", False, False)
                            If Zmienna_Licznik > 5 Then Exit For
                        End If
                        ' Each new order starts as savable, whatever happened to the previous one.
                        _Dokument_Do_Zapisu = True
                        '*** Zakładam nowy Dokument
                        JK_Redukuj_Pamiec()
                        ' Recorded before the header is built, so the next row compares its
                        ' NumerPelny with this order.
                        Nr_zamówienia = Dokument_temp.NumerPelny
                        Numer_ID_Zapisywanego = Dokument_temp.NumerIDObcegoDokumentu

                        '*** Zakładam sesję
                        JK_OPT_Sesja = JK_OPT_Login.CreateSession
                        ' Each order gets its own session, so each Save commits only that order's
                        ' objects.
                        Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                        Faktury = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag", Nothing)
                        ' AddNew gives the empty document that the rest of this branch fills in.
                        Faktura = Faktury.AddNew

                        ' For example "(3 z 10)" means the third row of ten, because
                        ' Zmienna_Licznik counts rows.
                        Form_Status_Dodaj_Opis("(" & Zmienna_Licznik & " z " & _Dokumenty_HA.Dokumenty_HA.Count & ") Zakładam dokument do zamówienia: " & Dokument_temp.NumerPelny & "...", False, "", False, False)
                        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                    Zasoby.STOPY_16x16,
                                                    "(" & Zmienna_Licznik & " z " & _Dokumenty_HA.Dokumenty_HA.Count & ") Zakładam dokument do zamówienia: " &
                                                    vbNewLine & Dokument_temp.NumerPelny,
                                                    False,
                                                    False)


                        '***
                        Faktura.Rodzaj = 308000
                        ' Must match the type 308 passed to the status lookup above.
                        Faktura.TypDokumentu = 308 '*** RO
                        ' The foreign number stored is the row's NumerPelny, the same value that
                        ' groups rows.
                        Faktura.NumerObcy = Nr_zamówienia



                        ' Only an active definition with the configured symbol is used; the symbol
                        ' was upper-cased when it was read.
                        Dim _DefinicjaRO = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").Item("DDf_Nieaktywna = 0 and DDf_Symbol='" & _Dokument_Symbol_RO & "'")
                        ' Linking the numerator to this definition makes the new document take its
                        ' numbering from the RO definition.
                        DirectCast(Faktura.Numerator, OP_KASBOLib.Numerator).DefinicjaDokumentu = _DefinicjaRO

                        ' The sale date comes from the row's operation date, while the issue date
                        ' feeds only DataWys.
                        Faktura.DataSprzedazy = Dokument_temp.Data_Operacji
                        ' The reservation expires the configured number of days after the issue
                        ' date. With the default 10, an order issued on day D expires on day D+10.
                        Faktura.DataWys = Dokument_temp.Data_Wystawienia.AddDays(Wazne_dni_Rezerwacji)


                        '*** Nagłówek
                        If Dokument_temp.Platnik.Nip <> "" Then
                            ' Reached when the payer's NIP is not empty; a Nothing NIP also equals
                            ' "" in this comparison and takes the Else branch. The payer is
                            ' searched by NIP, then by code, then created.
                            Try
                                ' Quotes in the NIP are doubled before the text goes into the
                                ' filter.
                                KontrahentPlatnik = Kontrahenci("Knt_Nip = '" & Replace(Dokument_temp.Platnik.Nip, "'", "''") & "'")
                                Faktura.Podmiot = KontrahentPlatnik
                            Catch ex As Exception
                                Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex.Message, False, "", False)
                                Try
                                    ' When the NIP lookup throws, the same text is tried as a
                                    ' contractor code.
                                    KontrahentPlatnik = Kontrahenci("Knt_Kod = '" & Replace(Dokument_temp.Platnik.Nip, "'", "''") & "'")
                                    Faktura.Podmiot = KontrahentPlatnik
                                Catch ex2 As Exception
                                    Form_Status_Dodaj_Opis_Debug("#CBłąd! " & ex2.Message, False, "", False)
                                    Form_Status_Dodaj_Opis("#P     dodaję kontrahenta: " & Dokument_temp.Platnik.Nip & " " & Dokument_temp.Platnik.Nazwa1, False, "", False, False)
                                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                                                  Zasoby.Dodaj_Knt_24x24,
                                                                                  "dodaję kontrahenta: " & Dokument_temp.Platnik.Nip &
                                                                                  vbNewLine & Dokument_temp.Platnik.Nazwa1,
                                                                                  False,
                                                                                  False)
                                    ' Only when both lookups throw is a new contractor created
                                    ' from the row's payer data.
                                    Dim Faktura_Kontrahent As CDNHeal.Kontrahent = JK_Module_Optima.JK_OPT_Dodaj_KNT(JK_OPT_Login, JK_OPT_Sesja, Dokument_temp.Platnik, False, True)
                                    ' Export is copied to the document only for a newly created
                                    ' payer. A payer found by NIP or code leaves the document's
                                    ' own value.
                                    Faktura.Export = Faktura_Kontrahent.Export

                                    ' A new contractor with Export 10 also sets the document's
                                    ' RozliczamPodatekWOSS flag to 1.
                                    If Faktura_Kontrahent.Export = 10 Then
                                        Faktura.RozliczamPodatekWOSS = 1
                                    End If
                                    ' The collection is recreated before the new contractor is
                                    ' looked up by its Akronim.
                                    Kontrahenci = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci", Nothing)
                                    ' The new contractor is fetched from the fresh collection by
                                    ' its Akronim, matched against Knt_Kod.
                                    KontrahentPlatnik = Kontrahenci(" Knt_Kod = '" & Faktura_Kontrahent.Akronim & "' ")
                                    Faktura.Podmiot = KontrahentPlatnik
                                End Try

                            End Try
                        Else
                            ' Without a NIP, the order goes to the one-off contractor whose code
                            ' is set in the settings.
                            KontrahentPlatnik = Kontrahenci(" Knt_Kod = '" & Domyslny_Kod_Kontrahenta_Rozliczeniowego & "' ")
                            Faktura.Podmiot = KontrahentPlatnik
                        End If

                        ' Overwrites the payer data copied onto this document, not the contractor
                        ' record. Nothing values become empty strings.
                        If Czy_napisywac_dane_Nabywcy_Z_Optimy_informacja_z_pliku = True Then

                            ' Name lines are copied unchanged, while each address part turns
                            ' Nothing into an empty string.
                            Faktura.PodNazwa1 = Dokument_temp.Platnik.Nazwa1
                            Faktura.PodNazwa2 = Dokument_temp.Platnik.Nazwa2
                            Faktura.PodNazwa3 = Dokument_temp.Platnik.Nazwa3
                            Faktura.PodAdres.Kraj = If(Dokument_temp.Platnik.Adres.Kraj Is Nothing, "", Dokument_temp.Platnik.Adres.Kraj)
                            Faktura.PodAdres.Miasto = If(Dokument_temp.Platnik.Adres.Miasto Is Nothing, "", Dokument_temp.Platnik.Adres.Miasto)
                            Faktura.PodAdres.KodPocztowy = If(Dokument_temp.Platnik.Adres.KodPocztowy Is Nothing, "", Dokument_temp.Platnik.Adres.KodPocztowy)
                            Faktura.PodAdres.Ulica = If(Dokument_temp.Platnik.Adres.Ulica Is Nothing, "", Dokument_temp.Platnik.Adres.Ulica)
                        End If

                        ' The recipient is found by NIP only. When that lookup throws, the one-off
                        ' contractor is used, and a new recipient is never created.
                        If Dokument_temp.Odbiorca.Nip <> "" Then
                            Try
                                ' Quotes are doubled here in the same way as for the payer.
                                KontrahentOdbiorca = Kontrahenci("Knt_Nip = '" & Replace(Dokument_temp.Odbiorca.Nip, "'", "''") & "'") '*
                                Faktura.Odbiorca = KontrahentOdbiorca
                            Catch ex As Exception
                                ' Any failure of the NIP lookup leads here, not only a missing
                                ' contractor.
                                KontrahentOdbiorca = Kontrahenci(" Knt_Kod = '" & Domyslny_Kod_Kontrahenta_Rozliczeniowego & "' ")
                                Faktura.Odbiorca = KontrahentOdbiorca
                            End Try

                        Else
                            ' Without a recipient NIP, the payer is reused only when both first
                            ' name lines match exactly; otherwise the one-off contractor is used.
                            If Dokument_temp.Platnik.Nazwa1 <> Dokument_temp.Odbiorca.Nazwa1 Then
                                KontrahentOdbiorca = Kontrahenci(" Knt_Kod = '" & Domyslny_Kod_Kontrahenta_Rozliczeniowego & "' ")
                            Else
                                KontrahentOdbiorca = KontrahentPlatnik
                            End If
                            ' Set in both branches, so the document always gets a recipient object
                            ' here.
                            Faktura.Odbiorca = KontrahentOdbiorca
                        End If

                        If Czy_napisywac_dane_Odbiorcy_Z_Optimy_informacja_z_pliku = True Then

                            ' Names are copied unchanged; address parts and the NIP are turned
                            ' from Nothing into "".
                            Faktura.OdbNazwa1 = Dokument_temp.Odbiorca.Nazwa1
                            Faktura.OdbNazwa2 = Dokument_temp.Odbiorca.Nazwa2
                            Faktura.OdbNazwa3 = Dokument_temp.Odbiorca.Nazwa3
                            Faktura.OdbAdres.Kraj = If(Dokument_temp.Odbiorca.Adres.Kraj Is Nothing, "", Dokument_temp.Odbiorca.Adres.Kraj)
                            Faktura.OdbAdres.Miasto = If(Dokument_temp.Odbiorca.Adres.Miasto Is Nothing, "", Dokument_temp.Odbiorca.Adres.Miasto)
                            Faktura.OdbAdres.KodPocztowy = If(Dokument_temp.Odbiorca.Adres.KodPocztowy Is Nothing, "", Dokument_temp.Odbiorca.Adres.KodPocztowy)
                            Faktura.OdbAdres.Ulica = If(Dokument_temp.Odbiorca.Adres.Ulica Is Nothing, "", Dokument_temp.Odbiorca.Adres.Ulica)
                            Faktura.OdbNipE = If(Dokument_temp.Odbiorca.Nip Is Nothing, "", Dokument_temp.Odbiorca.Nip)
                            ' The country code is set only when the helper returns a non-blank
                            ' value; otherwise the existing value stays.
                            Dim _Odb_Kraj_ISO = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(Faktura.OdbAdres.Kraj)
                            If _Odb_Kraj_ISO.Trim <> "" Then
                                Faktura.OdbNipKraj = _Odb_Kraj_ISO.Trim
                            End If
                        End If

                        ' When the document has Export 10 and no recipient NIP country was set,
                        ' the payer's NIP country is used.
                        If Faktura.Export = 10 And Faktura.OdbNipKraj = "" Then
                            Faktura.OdbNipKraj = Faktura.PodNipKraj
                        End If

                        ' Phone and e-mail are always taken from the file, whatever the overwrite
                        ' setting says.
                        Faktura.OdbTelefon = If(Dokument_temp.Odbiorca.Adres.Telefon Is Nothing, "", Dokument_temp.Odbiorca.Adres.Telefon)
                        Faktura.OdbEmail = If(Dokument_temp.Odbiorca.Adres.Email Is Nothing, "", Dokument_temp.Odbiorca.Adres.Email)

                        ' Logs the payer's code and first name line.
                        Form_Status_Dodaj_Opis("#S     Wybrany odbiorca: [" & Faktura.Podmiot.Akronim & "] " & Faktura.Podmiot.Nazwa1, False, "", False, False)

                        ' PLN or an empty currency leaves the document's default currency; any
                        ' other symbol is looked up by name.
                        If Not IsNothing(Dokument_temp.Waluta) AndAlso (Dokument_temp.Waluta.Trim <> "PLN" And Dokument_temp.Waluta.Trim <> "") Then
                            ' A failure of this lookup is not caught locally, so it ends the whole
                            ' import through the outer Catch.
                            Dim _Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Nieaktualizowana = 0 and WNa_Symbol='" & Replace(Dokument_temp.Waluta, "'", "''") & "'")
                            Faktura.Waluta = _Waluta
                        End If


                        '*** Wybranie formy Płatności
                        If Not IsNothing(Dokument_temp.FormaPlat) AndAlso Dokument_temp.FormaPlat.Trim <> "" Then
                            Try
                                ' Matches the name exactly as written in the file, with quotes
                                ' doubled.
                                Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Replace(Dokument_temp.FormaPlat, "'", "''") & "'")
                            Catch ex As Exception
                                Try
                                    ' Example: "Przelew bankowy" has no active form of that exact
                                    ' name, so its key "PRZELEW BANKOWY" gives "PRZELEW", which is
                                    ' looked up next.
                                    Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & _Zmapowane_formy_platnosci.Item(Dokument_temp.FormaPlat.ToUpper.Trim) & "'")
                                Catch ex2 As Exception
                                    ' If the default form also fails, the exception leaves both
                                    ' Catch blocks and ends the import.
                                    Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Domyślna_forma_platnosci & "'")
                                End Try
                            End Try
                        Else
                            ' The same default lookup when the file gives no form; a failure here
                            ' also ends the import.
                            Faktura.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_NieAktywny = 0 and FPl_Nazwa='" & Domyślna_forma_platnosci & "'")
                        End If


                        ' The status line below reports 2 as "brutto", so the document is
                        ' calculated from gross amounts.
                        Faktura.TypNB = 2
                        ' Since TypNB was just set to 2, this message always reads "brutto".
                        Form_Status_Dodaj_Opis("#S     dokument liczony od : " & IIf(Faktura.TypNB = 2, "brutto", "netto"), False, "", False, False)

                        ' The order notes become the document's remarks.
                        Faktura.Uwagi = Dokument_temp.Opis

                        '*** Dodanie atrybutów nadrzędnego dokumentu
                        Dim Atrybuty_temp As Atrybuty_Class = New Atrybuty_Class
                        ' The value is the assembly name followed by " [v. ", the version and "]".
                        Atrybuty_temp.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_nazwa_Aplikacji_Importujacej,
                                                                                    .Wartosc = My.Application.Info.AssemblyName & " [v. " & My.Application.Info.Version.ToString & "]"})
                        '*** Dodawanie atrybutów głównych bez ich podziału
                        JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                          Nothing,
                                                          False,
                                                          Atrybuty_temp.Atrybuty,
                                                          My.Forms.Form1,
                                                          False)
                        '*** Dodawanie atrybutów głównych z podziałem
                        JK_Module_Optima.JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                          Nothing,
                                                          Zakladaj_Wiele_Atrybutow_Dokumentu,
                                                          Dokument_temp.Atrybuty,
                                                          My.Forms.Form1,
                                                          False)


                    End If
                    ' Runs for every row, not once per document.
                    Form_Status_Dodaj_Opis("#SWybrany kraj:" & Faktura.PodNumerNIP.NIPKraj & " : " & Faktura.PodNipKraj & " ; " & Faktura.OdbNumerNIP.NIPKraj & " : " & Faktura.OdbNipKraj, False, "", False, False)

                    ' Runs for every row, so each row of the order adds its positions to the open
                    ' document. A single failure blocks saving the whole document.
                    If JK_OPT_Dodaj_Pozycje_HA(JK_OPT_Sesja,
                                          Faktura,
                                          Dokument_temp.Pozycje.ToArray,
                                          My.Forms.Form1,
                                          Zakladaj_Wiele_Atrybutow_Pozycji,
                                          False) = False Then _Dokument_Do_Zapisu = False
                Next

                '*** Zapisywanie ostatniej sesji
                If Not IsNothing(JK_OPT_Sesja) And _Dokument_Do_Zapisu = True Then
                    Form_Status_Dodaj_Opis("Zapisuję dokument do bazy...", False, "", False, False)
                    ' The last document goes through the same two-save sequence as those saved
                    ' inside the loop.
                    Faktura.Bufor = IIf(Generujemy_bufor = True, 1, 0)
                    Try
                        ' Commits the last order's session before its status attribute is
                        ' attached.
                        JK_OPT_Sesja.Save()
                        ' The last order's foreign ID is still held in Numer_ID_Zapisywanego from
                        ' when its document was opened.
                        ListaStatusow.Item(Numer_ID_Zapisywanego) = IIf(Faktura.Bufor = 1,
                                                                        _Status_Dokumentu_Bufor,
                                                                        _Status_Dokumentu_Nie_Bufor)
                        Dim Atrybuty_temp2 As Atrybuty_Class = New Atrybuty_Class
                        Atrybuty_temp2.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Kod = _Kod_atrybutu_nazwa_Statusu_Dokumentu,
                                                    .Wartosc = ListaStatusow.Item(Numer_ID_Zapisywanego)})
                        JK_OPT_Dodaj_Atrybuty_Do_Obiektu_HA(Faktura,
                                                      Nothing,
                                                      False,
                                                      Atrybuty_temp2.Atrybuty,
                                                      My.Forms.Form1,
                                                      True)
                        ' Persists the status attribute of the last document.
                        JK_OPT_Sesja.Save()

                        Form_Status_Dodaj_Opis("#NZapisano dokument: " & Faktura.NumerPelny, False, "", False, False)
                        TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                    Zasoby.ZAPISZ_OK,
                                                    "Zapisano dokument: " & Faktura.NumerPelny,
                                                    False,
                                                    False)

                    Catch ex As Exception
                        ' The error is reported, but Wynik still becomes True below because the
                        ' function goes on to the end.
                        _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Zapis_Sesji)",
                                                         ex,
                                                         _Tlo.Bez_Zmian,
                                                         _Ikona.Uwaga_Wykrzyknik_16x16)

                        My.Forms.Form1.TSL_Status.Text = "Błąd! (Zapis_Sesji)"
                        My.Forms.Form1.TSL_Status_Ustaw_Ikone(Zasoby.Uwaga_24x24,
                                                              True,
                                                              False)

                    End Try

                End If

                '*** Kończę formatkę statusu
                Form_Status_Dodaj_Opis("Koniec importu.", False, "", False, False)

                ' The final icon shows the worst outcome, with errors taking precedence over
                ' warnings.
                If Form_Status_Bledow > 0 Then
                    ' Form_Status_Bledow and Form_Status_Ostrzezen are the status form's counters
                    ' of errors and warnings.
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                                  Zasoby.META_CZERWONA_16x16,
                                                                  "Koniec importu z błędami!",
                                                                  False,
                                                                  False)
                ElseIf Form_Status_Ostrzezen > 0 Then
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                                  Zasoby.META_Pomaranczowa_16x16,
                                                                  "Koniec importu z ostrzeżeniami!",
                                                                  False,
                                                                  False)
                Else
                    Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                                  Zasoby.META_ZIELONA_32x32,
                                                                  "Koniec importu.",
                                                                  False,
                                                                  False)
                End If
                ' True means the run finished, not that every document was saved.
                Wynik = True
                Return Wynik
            Else
                ' Login failed: no session was created, Wynik stays False and the logout below
                ' still runs.
                Form_Pusta_Module.TSL_Status_Ustaw_IkoneTekst(Forma_Wolajaca,
                                                              Zasoby.META_CZERWONA_32x32,
                                                              "Koniec importu (z błędami).",
                                                              False,
                                                              False)
            End If

        Catch ex As Exception

            ' Any exception from the settings, the checks or the row loop ends here; documents
            ' committed in earlier sessions stay saved, and the one being built is not saved.
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!",
                                 ex,
                                 _Tlo.Bez_Zmian,
                                 _Ikona.Uwaga_Wykrzyknik_16x16)

        End Try

        ' Reached after a failed login or a caught exception; the successful path returns from
        ' inside the Try.
        Try
            ' Errors from the logout are swallowed so that Wynik is still returned.
            Wylogowanie(Nothing, False)
        Catch ex As Exception

        End Try
        ' Returns False on every path that reaches this line.
        Return Wynik
    End Function


End Module
