Imports JK_Bibliotekax_4
Imports JK_Import_RO_Woocommerce

''' <summary>Opcje, the manual read, the import and the tray, each as its user runs it.</summary>
Public Class Test_Zadania

    ''' <summary>
    ''' Two orders in the older layout, shared with Test_Automat. 1001 is in PLN with a date, a
    ''' prefixed NIP, shipping 15.50, a product image link and one extra product element. 1002 is in
    ''' EUR, undated, with different billing and shipping names.
    ''' </summary>
    Public Const Dwa_Zamowienia As String =
        "<Orders><Order><OrderKey>1001</OrderKey><Order_Date>2024-05-01 12:34:56</Order_Date><Currency>PLN</Currency>" &
        "<Payment_Method>przelew bankowy</Payment_Method><Order_Shipping>15.50</Order_Shipping><Shipping_Method_Title>Kurier</Shipping_Method_Title>" &
        "<Order_Status>wc-processing</Order_Status><Billing_First_Name>Jan</Billing_First_Name><Billing_Last_Name>Kowalski</Billing_Last_Name>" &
        "<Billing_NIP>PL 526-000-12-46</Billing_NIP><Billing_Phone>500100200</Billing_Phone><Shipping_First_Name>Jan</Shipping_First_Name>" &
        "<Shipping_Last_Name>Kowalski</Shipping_Last_Name><Paczkomat_kod>KRA01</Paczkomat_kod><Products><Product><Sku>PEN-16</Sku>" &
        "<Item_Price>49.90</Item_Price><Qty>2</Qty><Product_image_front>https://shop.example/wp-content/uploads/configurator-order/front.png</Product_image_front>" &
        "<KOLOR_MALOWANIA>czerwony</KOLOR_MALOWANIA></Product></Products></Order>" &
        "<Order><OrderKey>1002</OrderKey><Currency>EUR</Currency><Payment_Method>gotówka</Payment_Method><Order_Shipping>5</Order_Shipping>" &
        "<Order_Status>wc-processing</Order_Status><Billing_First_Name>Anna</Billing_First_Name><Shipping_First_Name>Ewa</Shipping_First_Name>" &
        "<Products><Product><Sku>ETUI</Sku><Item_Price>10.00</Item_Price><Qty>1</Qty></Product></Products></Order></Orders>"

    <Fact>
    Public Sub Opcje_pokazuja_ustawienia_a_zapisana_wartosc_odczytuje_program()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        ' StatusStrip derives from ToolStrip, so it is excluded; the first item of
                        ' the remaining strip opens the options window.
                        Dim Pasek = Forma.Controls.OfType(Of ToolStrip).First(Function(t) Not TypeOf t Is StatusStrip)
                        Dim Widziane As New List(Of String)
                        Z_Oknami(Sub() Pasek.Items(0).PerformClick(),
                                 Sub(Okno)
                                     ' The window's controls are named after the settings, so each
                                     ' can be found by its setting's name.
                                     Dim Format = Kontrolki(Okno).OfType(Of ComboBox).First(Function(c) c.Name = "Format pliku do importu")
                                     Widziane.Add(Format.Text)
                                     Widziane.Add(Kontrolki(Okno).First(Function(c) c.Name = "Adres FTP").Text)
                                     Widziane.Add(Kontrolki(Okno).First(Function(c) c.Name = "Firma").Text)
                                     ' Changes one value and saves it, so the program must read it
                                     ' back from storage.
                                     Format.SelectedItem = "Nowy format"
                                     Kontrolki(Okno).OfType(Of Button).First(Function(b) b.Text = "Zapisz").PerformClick()
                                 End Sub)
                        ' These are the defaults Nowy_Form1 wrote before the form was built.
                        Assert.Equal({"Poprzedni format", "ftp://ftp.serwer.example", "DEMO"}, Widziane)
                        Assert.Equal("Nowy format", Rejestr_Odczytaj("Format pliku do importu"))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Reczny_odczyt_pliku_daje_dokument_na_zamowienie_i_wlacza_import()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        ' Reads the file through the real dialog; a successful decode enables
                        ' Zapisz.
                        Wczytaj_Plik(Forma, Dwa_Zamowienia)
                        Assert.True(Forma.Button_Zapisz.Enabled)
                        Dim Dokumenty = GenerujDokumenty_RO._Dokumenty_HA.Dokumenty_HA
                        Assert.Equal({"1001", "1002"}, Dokumenty.Select(Function(d) d.NumerPelny))
                        Dim Pierwszy = Dokumenty(0)
                        ' The payer name is the first and last name uppercased, the NIP loses its
                        ' PL prefix and dashes, and the phone lands on the receiver's address.
                        Assert.Equal(("JAN KOWALSKI", "5260001246", "PL", "500100200"), (Pierwszy.Platnik.Nazwa1, Pierwszy.Platnik.Nip, Pierwszy.Platnik.NipKraj, Pierwszy.Odbiorca.Adres.Telefon))
                        ' PLN leaves Waluta empty, the payment method and status are uppercased,
                        ' and the date text is parsed to a DateTime.
                        Assert.Equal(("", "PRZELEW BANKOWY", "WC-PROCESSING", #5/1/2024 12:34:56 PM#), (Pierwszy.Waluta, Pierwszy.FormaPlat, Pierwszy.StatusDokumentu, Pierwszy.Data_Dokumentu))
                        ' Shipping becomes a Dostawa line placed before the products, quantity 1
                        ' at 15.5, while PEN-16 keeps quantity 2 at 49.9.
                        Assert.Equal({("Dostawa", 1.0, 15.5), ("PEN-16", 2.0, 49.9)}, Pierwszy.Pozycje.Select(Function(p) (p.KodTowaru, p.Ilosc, p.CenaT)))
                        ' Extra product elements become attributes with uppercased names, and the
                        ' image link is cut to its file name.
                        Assert.Equal({"PRODUCT_IMAGE_FRONT=front.png", "KOLOR_MALOWANIA=czerwony"}, Pierwszy.Pozycje(1).Atrybuty.Atrybuty.Select(Function(a) a.Kod & "=" & a.Wartosc))
                        ' Shipping method, status and parcel locker code become document
                        ' attributes, in the order they appear in the file.
                        Assert.Equal({"SHIPPING_METHOD_TITLE", "ORDER_STATUS", "PACZKOMAT_KOD"}, Pierwszy.Atrybuty.Select(Function(a) a.Kod))
                        ' The receiver's name comes from the shipping first name, uppercased.
                        Assert.Equal(("EUR", "EWA"), (Dokumenty(1).Waluta, Dokumenty(1).Odbiorca.Nazwa1))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Import_zaklada_RO_na_zamowienie_a_drugi_import_tego_pliku_nic_nie_dodaje()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        Wczytaj_Plik(Forma, Dwa_Zamowienia)
                        ' Zapisz imports the decoded documents into the company.
                        Forma.Button_Zapisz.PerformClick()

                        Dim RO = Dokumenty_RO()
                        ' Documents are numbered from 1 within the current year, in file order.
                        Assert.Equal({"RO/1/" & Now.Year, "RO/2/" & Now.Year}, RO.Select(Function(d) d.@TrN_NumerPelny))
                        ' The NIP gives payer and receiver code ABC, and by default the document
                        ' goes to the buffer (TrN_Bufor 1).
                        Assert.Equal({"1001", "ABC", "ABC", "przelew", "", "1", "500100200"}, {RO(0).@TrN_NumerObcy, RO(0).@TrN_PodmiotKod, RO(0).@TrN_OdbiorcaKod, RO(0).@TrN_FormaPlatnosci, If(RO(0).@TrN_Waluta, ""), RO(0).@TrN_Bufor, RO(0).@TrN_OdbTelefon})
                        ' TrN_DataWys is the sale date plus 10 days: 2024-05-01 gives 2024-05-11.
                        Assert.Equal({"2024-05-01", "2024-05-11", "2"}, {RO(0).@TrN_DataSprzedazy, RO(0).@TrN_DataWys, RO(0).@TrN_TypNB})
                        Assert.Contains("ORDER_STATUS:WC-PROCESSING", RO(0).@TrN_Uwagi)
                        ' PLN prices go to CenaT with CenaWWD 0, at VAT 23.
                        Assert.Equal({"Dostawa 1 15.5 0 23", "PEN-16 2 49.9 0 23"}, RO(0).<Elementy>.<Element>.Select(Function(e) String.Join(" ", e.@Twr_Kod, e.@Ilosc, e.@CenaT, e.@CenaWWD, e.@StawkaVAT)))
                        ' Skip(1) passes over the element's first attribute, leaving only the
                        ' extra product element.
                        Assert.Equal({"KOLOR_MALOWANIA"}, RO(0).<Elementy>.<Element>(1).<Atrybuty>.<Atrybut>.Select(Function(a) a.@Kod).Skip(1))
                        ' The document's attributes start with Aplikacja and end with Status,
                        ' which holds the status reported back.
                        Assert.Equal({"Aplikacja", "SHIPPING_METHOD_TITLE", "ORDER_STATUS", "PACZKOMAT_KOD", "Status"}, RO(0).<Atrybuty>.<Atrybut>.Select(Function(a) a.@Kod))
                        Assert.Equal("wc-checkout-draft", RO(0).<Atrybuty>.<Atrybut>.Last.@Wartosc)
                        Assert.Equal({"!NIEOKREŚLONY!", "!NIEOKREŚLONY!", "EUR", "gotówka"}, {RO(1).@TrN_PodmiotKod, RO(1).@TrN_OdbiorcaKod, RO(1).@TrN_Waluta, RO(1).@TrN_FormaPlatnosci})
                        ' In EUR the prices move to CenaWWD with CenaT 0.
                        Assert.Equal({"Dostawa 0 5", "ETUI 0 10"}, RO(1).<Elementy>.<Element>.Select(Function(e) String.Join(" ", e.@Twr_Kod, e.@CenaT, e.@CenaWWD)))
                        Assert.Equal("Status=wc-checkout-draft", RO(1).<Atrybuty>.<Atrybut>.Select(Function(a) a.@Kod & "=" & a.@Wartosc).Last)
                        ' Each imported order is reported as wc-checkout-draft, and Zapisz goes
                        ' off until the next read.
                        Assert.Equal({"1001=wc-checkout-draft", "1002=wc-checkout-draft"}, GenerujDokumenty_RO.ListaStatusow.Select(Function(s) s.Key & "=" & s.Value))
                        Assert.False(Forma.Button_Zapisz.Enabled)

                        ' Reading and importing the same file again adds no RO and leaves the
                        ' reported statuses as they were.
                        Wczytaj_Plik(Forma, Dwa_Zamowienia)
                        Forma.Button_Zapisz.PerformClick()
                        Assert.Equal(2, Dokumenty_RO().Count)
                        Assert.Equal({"1001=wc-checkout-draft", "1002=wc-checkout-draft"}, GenerujDokumenty_RO.ListaStatusow.Select(Function(s) s.Key & "=" & s.Value))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Zminimalizowane_okno_znika_z_paska_zadan_a_dwuklik_ikony_je_przywraca()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1()
                        ' Minimising hides the window from the taskbar and deactivates it. These
                        ' changes arrive through window messages, so Czekaj pumps them before the
                        ' checks.
                        Forma.WindowState = FormWindowState.Minimized
                        Czekaj(Function() Not Forma.ShowInTaskbar AndAlso Form.ActiveForm IsNot Forma)
                        Assert.False(Forma.ShowInTaskbar)
                        Assert.NotSame(Forma, Form.ActiveForm)
                        ' NotifyIcon has no public way to raise a double click, so its protected
                        ' raiser is called by reflection with a left double click.
                        GetType(NotifyIcon).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Forma.NotifyIcon1, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
                        ' The double click must restore the window to Normal and activate it.
                        Czekaj(Function() Forma.WindowState = FormWindowState.Normal AndAlso Form.ActiveForm Is Forma)
                        Assert.Equal(FormWindowState.Normal, Forma.WindowState)
                        Assert.Same(Forma, Form.ActiveForm)
                    End Sub)
    End Sub

End Class
