' Imports orders from XML files and turns them into sales documents, either by hand through the
' Load and Save buttons or on a timer. The constructor registers the settings. Form1_Load then
' picks once which routine the timer runs. Importuj_z_FTP fetches every XML file from an FTP
' folder and moves each one into a processed folder after success. Importuj_z_URL downloads one
' file from an address and can upload order statuses by FTP. Every path goes through
' Wczytaj_plik_XML_Woocommerse_dekoduj_dane, which fills the shared _Dokumenty_HA list, and then
' calls Generuj_Dokumenty_RO1 with the form.
Imports System.IO
Imports System.Net
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Struktury.Atrybuty_Class
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class
Imports JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Platnik_HA
Imports JK_Bibliotekax_4.JK_Struktury.Dokument_HA_Class.Pozycja_HA.ReWa_HA
Imports JK_Bibliotekax_4.JK_Struktury.AnkietyParametry_Struktura
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_Module1
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.JK_Funkcje_Rejestry
Imports JK_Bibliotekax_4.JK_Funkcje_Int
Imports JK_Bibliotekax_4.Module_JK_Dodatkowe
Imports JK_Bibliotekax_4.JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Baza_Danych
Imports JK_Bibliotekax_4.JK_Funkcje_DB
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.JK_Funkcje_Wspolne
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Struktury_RejestrWzorcowy_INI
Imports JK_Bibliotekax_4.Module_JK_Import_Eksport
Imports JK_Bibliotekax_4.Struktura_Parametry_Dodatkowe

Imports JK_Bibliotekax_4.Form_Pusta_Module
Imports JK_Bibliotekax_4.Module_Form_Pytanie
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Formaty_Plikow
Imports JK_Bibliotekax_4.Module_LOG
Imports JK_Bibliotekax_4.Module_Komunikat
Imports JK_Bibliotekax_4.Module_JK_Operacje
Imports JK_Bibliotekax_4.Module_JK_Sprzedaz
Imports System.Drawing.Imaging
Imports System.Xml
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Main window of the importer: it holds the timer component JK_Automat1, the tray icon, the manual
''' Load and Save buttons, and GroupBox3, which is disabled while documents are generated. The
''' decode method leaves its result in _Dokumenty_HA, not in a field of this form.
''' </summary>
Public Class Form1

    Public __czas As Long
    ''' <summary>
    ''' True from the start of New until the end of Form1_Load, so it marks the span in which
    ''' settings are registered and no timer handler is attached yet.
    ''' </summary>
    Public _load As Boolean


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        ' Runs on every start, so the value stored under Parametry2 changes with each launch; it
        ' is built from the current time passed twice through JK_Kr.
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True), True), False)

        TSL_Status.Text = ""

        ' The import mode is chosen only here, and only one routine is attached to the timer
        ' event, so a changed setting takes effect at the next start. Any value other than exactly
        ' serwera FTP after trimming selects the URL routine.
        If Rejestr_Odczytaj("Import danych z:", False).ToString.Trim = "serwera FTP" Then
            AddHandler JK_Automat1.WykonajAkcje, New JK_Bibliotekax_4.JK_Automat.WykonajAkcjeEventHandler(AddressOf Importuj_z_FTP)
        Else
            AddHandler JK_Automat1.WykonajAkcje, New JK_Bibliotekax_4.JK_Automat.WykonajAkcjeEventHandler(AddressOf Importuj_z_URL)
            ' In URL mode the manual Load and Save buttons are disabled, leaving the timer run; in
            ' FTP mode they keep their designer state.
            Button_Wczytaj.Enabled = False
            Button_Zapisz.Enabled = False
        End If
        _load = False
    End Sub

    ''' <summary>
    ''' Registers the settings and their defaults before any of them is read. The combo box options
    ''' are the same literals the rest of the form compares against (serwera FTP, Tak, Nie kasuj,
    ''' Poprzedni format, Nowy format). Renaming an option here without changing the matching
    ''' comparison leaves that branch unreachable.
    ''' </summary>
    Sub New()
        _load = True
        InitializeComponent()
        ' Registered ahead of the settings below; the column-name settings read by the decode
        ' method are not added in this constructor.
        MyApp_Par_Dodatkowe_dodaj_parametry_KNF_Generuj_Dokumenty_RO()

        MyApp_Par_Dodatkowe.AddNew("Import danych z:", "serwera FTP", "Źródło danych", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"serwera FTP", "linku URL"})
        ' Read only by Importuj_z_URL, which downloads this address with WebClient.DownloadString.
        MyApp_Par_Dodatkowe.AddNew("Adres URL pliku z zamówieniami", "https://sklep.xxx.pl", "ustawienia URL")
        ' The downloaded URL file is saved in this folder under the fixed name JK_Import_RO.xml,
        ' which is overwritten on every run.
        MyApp_Par_Dodatkowe.AddNew("Katalog plików tymczasowych", "c:\", "ustawienia URL")

        ' The group below configures the status upload done after a successful URL import; only
        ' the exact value Tak turns it on.
        MyApp_Par_Dodatkowe.AddNew("Czy wysyłać dane na FTP (wysyłanie)", "Nie", "ustawienia FTP - wysyłanie danych", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Katalog plików tymczasowych (wysyłanie)", "c:\", "ustawienia FTP - wysyłanie danych")
        MyApp_Par_Dodatkowe.AddNew("Nazwa pliku (wysyłanie)", "JK_Import_RO_Woocommerce.xml", "ustawienia FTP - wysyłanie danych")
        MyApp_Par_Dodatkowe.AddNew("Adres FTP (wysyłanie)", "ftp://ftp.serwer.example", "ustawienia FTP - wysyłanie danych")
        MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP (wysyłanie)", "xxx", "ustawienia FTP - wysyłanie danych")
        MyApp_Par_Dodatkowe.AddNew("Hasło FTP (wysyłanie)", "xxx", "ustawienia FTP - wysyłanie danych")
        MyApp_Par_Dodatkowe.AddNew("FTP active <Tak/Nie> (wysyłanie)", "Nie", "ustawienia FTP - wysyłanie danych", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        ' Milliseconds. The text is converted implicitly when it is assigned to
        ' FtpWebRequest.Timeout, so a non-numeric value raises inside the import and ends that
        ' run.
        MyApp_Par_Dodatkowe.AddNew("FTP Timeout (ms) (wysyłanie)", "120000", "ustawienia FTP - wysyłanie danych")

        ' The download settings below are read only by Importuj_z_FTP. Files fetched from the
        ' server are written to this local folder before they are decoded.
        MyApp_Par_Dodatkowe.AddNew("Katalog plików na dysku", "c:\", "ustawienia FTP - pobieranie danych")
        ' Folder on the server, relative to the listed directory, into which files are renamed
        ' after successful generation; the deletion pass lists only this folder.
        MyApp_Par_Dodatkowe.AddNew("Nazwa folderu dla zaimportowanych plików", "Wczytane", "ustawienia FTP - pobieranie danych")
        MyApp_Par_Dodatkowe.AddNew("Adres FTP", "ftp://ftp.serwer.example", "ustawienia FTP - pobieranie danych")
        MyApp_Par_Dodatkowe.AddNew("Użytkownik FTP", "xxx", "ustawienia FTP - pobieranie danych")
        MyApp_Par_Dodatkowe.AddNew("Hasło FTP", "xxx", "ustawienia FTP - pobieranie danych")
        ' Tak, in any case, selects active mode; any other value leaves the listing requests
        ' passive.
        MyApp_Par_Dodatkowe.AddNew("FTP active <Tak/Nie>", "Nie", "ustawienia FTP - pobieranie danych", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("FTP Timeout (ms)", "120000", "ustawienia FTP - pobieranie danych")
        ' Nie kasuj is compared without regard to case and skips deletion; every other option is
        ' read as a number of days, so 3 deletes processed files dated earlier than now minus
        ' three days.
        MyApp_Par_Dodatkowe.AddNew("Kasuj zaimportowane pliki starsze niż ilość dni:", "Nie kasuj", "ustawienia FTP - pobieranie danych", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Nie kasuj", "1", "2", "3", "5", "10"})

        ' Compared exactly after trimming in the decode method. Poprzedni format expects
        ' Orders/Order/Products/Product, and Nowy format expects data/post/OrderItems/Item. A
        ' value matching neither reads no orders, and the method returns False.
        MyApp_Par_Dodatkowe.AddNew("Format pliku do importu", "Poprzedni format", "Formaty plików", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ComboBox, {"Poprzedni format", "Nowy format"})

        ' Set before Ustal_Connection runs, so these module-level flags are already in place for
        ' whatever it reports.
        _Bledy_Do_Statusu = True
        _Bledy_Do_Komunikatu = False

        ' The form's Tag is checked right after Ustal_Connection is given the form; a False Tag
        ' ends the process from inside the constructor, before the form is ever shown or loaded.
        Module_JK_Tabele.Ustal_Connection(Me, False, "KB;KP")
        If Tag = False Then
            NotifyIcon1.Dispose() ' Under Mono a tray icon left to the finalizer at exit hangs the process.
            End
        End If
    End Sub

    ''' <summary>
    ''' Manual read: Save becomes usable only after a file was chosen and decoded without error, so
    ''' from this button generation never runs on a failed or cancelled read.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        If Wczytaj_plik_XML_Woocommerse() Then
            Button_Zapisz.Enabled = True
        Else
            Button_Zapisz.Enabled = False
        End If

        ' Returns focus to the form after the file dialog has closed.
        Focus()
    End Sub

    ''' <summary>
    ''' Manual generation of the documents decoded by the last read. GroupBox3 is disabled for the
    ''' run and enabled again on both the normal and the error path. An exception is written to the
    ''' log instead of being shown.
    ''' </summary>
    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Try
            GroupBox3.Enabled = False
            ' The session object is cleared before every generation run, here and in both timer
            ' routines, so no run starts with the session left by the previous one.
            JK_OPT_Sesja = Nothing

            ' JK_Powiedz() before and JK_Powiedz(False) after bracket the generation; the catch
            ' repeats the closing call so the pair is completed on failure too.
            JK_Powiedz()
            Generuj_Dokumenty_RO1(Me)

            JK_Powiedz(False)
            GroupBox3.Enabled = True
        Catch EX As Exception
            ' The error goes only to the log file named by that setting; no message box is shown.
            LOG_Zapisz_do_LOGu("Błąd! (Button_Zapisz_Click) => " & EX.Message, "", "Ścieżka do plików LOG")
            JK_Powiedz(False)
            GroupBox3.Enabled = True
        End Try

        ' Save is disabled after every attempt, successful or not, so the same decoded orders
        ' cannot be generated twice without reading a file again.
        Button_Zapisz.Enabled = False
    End Sub

    ''' <summary>
    ''' Lets the user pick an XML file and decodes it. ShowDialog's result is not checked: FileName
    ''' is preset to the filter text *.xml, and a cancelled dialog is recognised by that value being
    ''' unchanged. Example: cancelling leaves FileName as *.xml, so the warning is shown and False
    ''' is returned.
    ''' </summary>
    Private Function Wczytaj_plik_XML_Woocommerse() As Boolean
        Dim filter_txt = "Plik XML|*.xml"
        Dim filename = "*.xml"

        OpenFileDialog1.Filter = filter_txt
        OpenFileDialog1.FileName = filename
        OpenFileDialog1.ShowDialog()
        ' Repaints the area the dialog covered before the slow read starts.
        Refresh()

        If OpenFileDialog1.FileName <> filename Then
            Return Wczytaj_plik_XML_Woocommerse_dekoduj_dane(OpenFileDialog1.FileName)
        End If
        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Uwaga_24x24, "Nie wybrano pliku do wczytania!")

        Return False
    End Function

    ''' <summary>
    ''' Reads the file, cleans the text, parses it and builds one Dokument_HA_Class per order into
    ''' _Dokumenty_HA. It returns True only when the whole walk finished. Any exception while
    ''' walking discards every document of the file, not just the order at fault. The manual button
    ''' and both timer routines all come here, so a change affects all three paths.
    ''' </summary>
    Private Function Wczytaj_plik_XML_Woocommerse_dekoduj_dane(Plik As String) As Boolean
        Dim _OK As Boolean

        Form_Status_Dodaj_Opis("Odczyt pliku: " & Plik & " ...")

        TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.STOPY_16x16, "Odczyt pliku...")

        ' Lets the status text set above be painted before the read blocks the UI thread.
        Application.DoEvents()
        Dim Zawartosc_pliku As String = ""
        ' The whole file is read as UTF-8 into one string, so the text replacements below work on
        ' raw markup before any XML parsing.
        Dim objReader As New System.IO.StreamReader(Plik, System.Text.Encoding.UTF8)

        Zawartosc_pliku = objReader.ReadToEnd()
        objReader.Close()

        TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)

        ' XmlDocument rejects entities it does not define, such as &nbsp;, so entities are deleted
        ' rather than decoded before parsing, and their text goes with them: "A &amp; B" becomes
        ' "A  B". The bare forms catch what is left when the ampersand is already gone.
        Zawartosc_pliku = Zawartosc_pliku.Replace("&amp;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("amp;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("&nbsp;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("nbsp;", "")

        ' Some files carry element names made of link markup around the engraving type. Each known
        ' combination is rewritten into a plain typ_graweru element holding the value, and the
        ' self-closing form is dropped. The search strings must match the file character for
        ' character, including the two spaces; any other variant reaches the parser unchanged.
        Zawartosc_pliku = Zawartosc_pliku.Replace("<<a href=""/typ-graweru/"" target=""_blank"" title=""Potrzebujesz więcej informacji?"">  Czytaj więcej...</a>>Ciemny grawer</<a href=""/typ-graweru/"" target=""_blank"" title=""Potrzebujesz więcej informacji?"">  Czytaj więcej...</a>>", "<typ_graweru>Ciemny grawer</typ_graweru>")
        Zawartosc_pliku = Zawartosc_pliku.Replace("<<a href=""/typ-graweru/"" target=""_blank"" title=""Potrzebujesz więcej informacji?"">  Czytaj więcej...</a>>Jasny grawer</<a href=""/typ-graweru/"" target=""_blank"" title=""Potrzebujesz więcej informacji?"">  Czytaj więcej...</a>>", "<typ_graweru>Jasny grawer</typ_graweru>")
        Zawartosc_pliku = Zawartosc_pliku.Replace("<<a href=""/typ-graweru/"" target=""_blank"" title=""Potrzebujesz więcej informacji?"">  Czytaj więcej...</a>/>", "")

        ' These numeric character references are removed together with their bare forms, in the
        ' same way as the named entities above.
        Zawartosc_pliku = Zawartosc_pliku.Replace("&#122;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("#122;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("&#322;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("#322;", "")
        ' Longer forms go first so that the slash of an escaped tag goes too:
        ' "&lt;b&gt;x&lt;/b&gt;" becomes "bxb". Swapping the order would leave stray slashes.
        Zawartosc_pliku = Zawartosc_pliku.Replace("&lt;/", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("&lt;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("/&gt;", "")
        Zawartosc_pliku = Zawartosc_pliku.Replace("&gt;", "")
        ' An empty closing tag left in the text would stop the parser, so any occurrence is
        ' removed last, after the escaped brackets are gone.
        Zawartosc_pliku = Zawartosc_pliku.Replace("</>", "")

        ' A first parse whose outcome is discarded: a failure here is caught and not reported. The
        ' parse in the next Try is the one whose failure ends the method with the structure error
        ' message.
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(Zawartosc_pliku)
        Catch ex As Exception
            oo()
        End Try

        TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)

        ' Documents from a previous read are dropped before this file's orders are added.
        _Dokumenty_HA = Nothing

        ' Substrings cut from image addresses later, applied to the front and back images
        ' separately.
        Dim url_img_front_do_usuniecia As String = Rejestr_Odczytaj("Usuń tekst z adresu zdjęcia (product_image_front)").ToString
        Dim url_img_back_do_usuniecia As String = Rejestr_Odczytaj("Usuń tekst z adresu zdjęcia (product_image_back)").ToString

        ' Tak in any letter case turns on copying each document attribute into Opis as a
        ' NAME:VALUE line.
        Dim Dopisuj_atrybuty_dokumentu_do_Opisu As Boolean = Rejestr_Odczytaj("Dopisuj atrybuty dokumentu również do Opisu dokumentu <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
        ' The names are trimmed and upper-cased below to match the upper-cased element names. A
        ' trailing semicolon leaves an empty entry, which matches no element.
        Dim Dodatkowe_atrybuty_dokumentu_nazwy As String() = Rejestr_Odczytaj("Dodatkowe atrybuty (rozdzielone średnikiem)").ToString.Trim.Split(CChar(";"))

        For i = 0 To Dodatkowe_atrybuty_dokumentu_nazwy.Length - 1
            Dodatkowe_atrybuty_dokumentu_nazwy(i) = Dodatkowe_atrybuty_dokumentu_nazwy(i).Trim.ToUpper
        Next

        ' Column names are upper-cased to match xml_pole.Name.ToUpper in the Select Case. Select Case
        ' runs only the first matching Case, so if two settings name the same element only the
        ' earlier one takes effect. An empty setting never matches, since element names are never
        ' empty.
        Dim Nazwa_kolumny_Nr_Zamowienia As String = Rejestr_Odczytaj("Nazwa kolumny Nr zamówienia").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_NrID_zamowienia As String = Rejestr_Odczytaj("Nazwa kolumny NrID zamówienia").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Data_sprzedazy As String = Rejestr_Odczytaj("Nazwa kolumny Data sprzedaży").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Waluta As String = Rejestr_Odczytaj("Nazwa kolumny Waluta").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Metoda_platnosci As String = Rejestr_Odczytaj("Nazwa kolumny Metoda płatności").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Koszt_wysylki As String = Rejestr_Odczytaj("Nazwa kolumny Koszt wysyłki").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Nazwa_wysylki As String = Rejestr_Odczytaj("Nazwa kolumny Nazwa wysyłki").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Opis_zamowienia As String = Rejestr_Odczytaj("Nazwa kolumny Opis zamówienia").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Status_zamowienia As String = Rejestr_Odczytaj("Nazwa kolumny Status zamówienia").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Faktura As String = Rejestr_Odczytaj("Nazwa kolumny Faktura (1 = Tak)").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Email_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Email").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Telefon_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Telefon").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Imie_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Imię").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Nazwisko_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Nazwisko").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Nazwa_firmy_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Nazwa firmy").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_NIP_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik NIP").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Miasto_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Miasto").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Kod_Pocztowy_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Kod Pocztowy").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Adres_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Adres").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Kraj_platnika As String = Rejestr_Odczytaj("Nazwa kolumny Płatnik Kraj").ToString.Trim.ToUpper

        Dim Nazwa_kolumny_Telefon_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Telefon").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Email_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Email").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Imie_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Imię").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Nazwisko_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Nazwisko").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Nazwa_firmy_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Nazwa firmy").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Miasto_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Miasto").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Kod_Pocztowy_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Kod Pocztowy").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Adres_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Adres").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Kraj_odbiorcy As String = Rejestr_Odczytaj("Nazwa kolumny Odbiorca Kraj").ToString.Trim.ToUpper


        Dim Nazwa_kolumny_Kod_towaru As String = Rejestr_Odczytaj("Nazwa kolumny Kod towaru").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Cena As String = Rejestr_Odczytaj("Nazwa kolumny Cena").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_Ilosc As String = Rejestr_Odczytaj("Nazwa kolumny Ilość").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_StawkaVAT As String = Rejestr_Odczytaj("Nazwa kolumny stawka VAT").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_product_image_front As String = Rejestr_Odczytaj("Nazwa kolumny Product_image_front").ToString.Trim.ToUpper
        Dim Nazwa_kolumny_product_image_back As String = Rejestr_Odczytaj("Nazwa kolumny Product_image_back").ToString.Trim.ToUpper

        ' Same rules as the document list above, applied to the fields of each product element.
        Dim Dodatkowe_atrybuty_pozycji_nazwy As String() = Rejestr_Odczytaj("Dodatkowe atrybuty pozycji (rozdzielone średnikiem)").ToString.Trim.Split(CChar(";"))

        For i = 0 To Dodatkowe_atrybuty_pozycji_nazwy.Length - 1
            Dodatkowe_atrybuty_pozycji_nazwy(i) = Dodatkowe_atrybuty_pozycji_nazwy(i).Trim.ToUpper
        Next

        TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)


        ' Read without changing case, so the comparison below needs the exact option text.
        Dim Format_pliku_do_importu = Rejestr_Odczytaj("Format pliku do importu").ToString.Trim

        ' A failure of this parse, or of anything outside the inner Try blocks, ends in the outer
        ' catch with the structure error message.
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(Zawartosc_pliku)
            If Format_pliku_do_importu = "Poprzedni format" Then
                Try
                    ' Enumerating the document yields its top-level nodes, such as the declaration
                    ' and the root element; only an element named Orders, in any case, is
                    ' processed.
                    For Each xml_wezel As Object In doc
                        If TypeOf xml_wezel Is XmlElement Then
                            If xml_wezel.Name.ToUpper = "Orders".ToUpper Then

                                '1-sza petla TAG CONTENT
                                For Each xml_zamowienie As XmlElement In xml_wezel

                                    TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)

                                    ' Only Order elements become documents; other siblings are
                                    ' skipped without error.
                                    If xml_zamowienie.Name.ToUpper = "Order".ToUpper Then

                                        ' A fresh document per order. Its fields are filled in the
                                        ' order the child elements appear, which matters for the
                                        ' currency, contact and name cases below.
                                        Dim _Dokument_HA As New Dokument_HA_Class

                                        For Each xml_pole As XmlElement In xml_zamowienie '2-ga petla

                                            Dim Wartosc_pozycji As String = ""

                                            If Not String.IsNullOrEmpty(xml_pole.InnerText) Then
                                                ' Document-level values are trimmed and upper-cased,
                                                ' so names, addresses and e-mails are stored in
                                                ' capitals; for example, a city written Kraków
                                                ' becomes KRAKÓW. Product fields below keep their
                                                ' case.
                                                Wartosc_pozycji = xml_pole.InnerText.ToUpper.Trim

                                            End If

                                            Select Case xml_pole.Name.ToUpper

                                                Case Nazwa_kolumny_Nr_Zamowienia
                                                    ' Dots become commas, so an order number 123.4 is
                                                    ' stored as 123,4.
                                                    _Dokument_HA.NumerPelny = Wartosc_pozycji.Replace(".", ",")

                                                Case Nazwa_kolumny_Data_sprzedazy
                                                    ' All three dates come from the one sale-date
                                                    ' element.
                                                    _Dokument_HA.Data_Dokumentu = JK_Data_Parse(Wartosc_pozycji).Value
                                                    _Dokument_HA.Data_Operacji = _Dokument_HA.Data_Dokumentu
                                                    _Dokument_HA.Data_Wystawienia = _Dokument_HA.Data_Dokumentu

                                                Case Nazwa_kolumny_Waluta
                                                    ' PLN is removed, so a PLN order ends with an empty
                                                    ' currency, and the price cases treat empty and PLN
                                                    ' alike. Example: pln becomes PLN and then empty, so
                                                    ' prices go to CenaT; EUR stays, so prices go to
                                                    ' CenaWWD.
                                                    _Dokument_HA.Waluta = Wartosc_pozycji.ToString.Trim.ToUpper.Replace("PLN", "")

                                                Case Nazwa_kolumny_Metoda_platnosci
                                                    _Dokument_HA.FormaPlat = Wartosc_pozycji

                                                Case Nazwa_kolumny_Koszt_wysylki
                                                    ' The cost string, with its dot turned into a comma,
                                                    ' is compared with zero through implicit numeric
                                                    ' conversion. Example: 15.00 becomes 15,00, so a
                                                    ' Dostawa line with quantity 1 and price 15 is
                                                    ' added; 0.00 adds nothing. The price goes to CenaT
                                                    ' or CenaWWD according to the currency read so far,
                                                    ' so a currency element placed after this one does
                                                    ' not change it.
                                                    If Wartosc_pozycji.Replace(".", ",") <> 0 Then
                                                        Dim _Pozycja_HA1 As New Dokument_HA_Class.Pozycja_HA
                                                        _Pozycja_HA1.Inicjuj_Wartosci()

                                                        _Pozycja_HA1.KodTowaru = "Dostawa"
                                                        _Pozycja_HA1.Ilosc = 1
                                                        If _Dokument_HA.Waluta.Trim.ToUpper = "" Or _Dokument_HA.Waluta.Trim.ToUpper = "PLN" Then
                                                            _Pozycja_HA1.CenaT = CDbl(Wartosc_pozycji.Replace(".", ","))
                                                        Else
                                                            _Pozycja_HA1.CenaWWD = CDbl(Wartosc_pozycji.Replace(".", ","))
                                                        End If
                                                        _Dokument_HA.DodajPozycje(_Pozycja_HA1)
                                                    End If

                                                ' Shipping name, description and status share one
                                                ' branch. Each becomes an attribute whose code is
                                                ' the element name, and the status is also stored as
                                                ' StatusDokumentu.
                                                Case Nazwa_kolumny_Nazwa_wysylki, Nazwa_kolumny_Opis_zamowienia, Nazwa_kolumny_Status_zamowienia
                                                    If xml_pole.Name.ToUpper = Nazwa_kolumny_Status_zamowienia Then
                                                        _Dokument_HA.StatusDokumentu = Wartosc_pozycji
                                                    End If
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & Wartosc_pozycji & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = Wartosc_pozycji})

                                                ' Only the value 1 means Tak; any other value,
                                                ' including an empty element, is recorded as Nie.
                                                Case Nazwa_kolumny_Faktura
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & IIf(Wartosc_pozycji = "1", "Tak", "Nie") & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = IIf(Wartosc_pozycji = "1", "Tak", "Nie")})

                                                ' Payer e-mail and phone are also copied to the
                                                ' recipient. A recipient element read later with a
                                                ' value overrides the copy, while one read earlier
                                                ' is overwritten by it.
                                                Case Nazwa_kolumny_Email_platnika
                                                    _Dokument_HA.Platnik.Adres.Email = Wartosc_pozycji
                                                    _Dokument_HA.Odbiorca.Adres.Email = Wartosc_pozycji

                                                Case Nazwa_kolumny_Telefon_platnika
                                                    _Dokument_HA.Platnik.Adres.Telefon = Wartosc_pozycji
                                                    _Dokument_HA.Odbiorca.Adres.Telefon = Wartosc_pozycji

                                                Case Nazwa_kolumny_Imie_platnika
                                                    ' The text passed is the current Nazwa followed by a
                                                    ' space and this part, so first and last names are
                                                    ' joined in the order their elements appear.
                                                    _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Dokument_HA.Platnik.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwisko_platnika
                                                    _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Dokument_HA.Platnik.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwa_firmy_platnika
                                                    ' A non-empty company name is passed on its own
                                                    ' rather than appended to Nazwa; an empty element
                                                    ' leaves the payer's name untouched.
                                                    If Not Wartosc_pozycji = "" Then

                                                        _Dokument_HA.Platnik.Nazwa_rozbij_na_123(Wartosc_pozycji)
                                                    End If

                                                Case Nazwa_kolumny_NIP_platnika
                                                    _Dokument_HA.Platnik.NIP_rozbij_na_NIP_i_kraj(Wartosc_pozycji)
                                                Case Nazwa_kolumny_Miasto_platnika
                                                    _Dokument_HA.Platnik.Adres.Miasto = Wartosc_pozycji
                                                Case Nazwa_kolumny_Adres_platnika
                                                    _Dokument_HA.Platnik.Adres.Ulica = Wartosc_pozycji
                                                Case Nazwa_kolumny_Kod_Pocztowy_platnika
                                                    _Dokument_HA.Platnik.Adres.KodPocztowy = Wartosc_pozycji

                                                Case Nazwa_kolumny_Kraj_platnika
                                                    _Dokument_HA.Platnik.Adres.Kraj = Wartosc_pozycji

                                                ' An empty recipient phone falls back to the payer's
                                                ' phone as read so far; if the payer phone element
                                                ' comes later, it overwrites the recipient phone
                                                ' anyway.
                                                Case Nazwa_kolumny_Telefon_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Adres.Telefon = Wartosc_pozycji
                                                    Else
                                                        _Dokument_HA.Odbiorca.Adres.Telefon = _Dokument_HA.Platnik.Adres.Telefon
                                                    End If

                                                ' Same fallback as the phone: an empty recipient
                                                ' e-mail takes the payer's e-mail known at this
                                                ' point.
                                                Case Nazwa_kolumny_Email_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Adres.Email = Wartosc_pozycji
                                                    Else
                                                        _Dokument_HA.Odbiorca.Adres.Email = _Dokument_HA.Platnik.Adres.Email
                                                    End If

                                                Case Nazwa_kolumny_Imie_odbiorcy
                                                    _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(_Dokument_HA.Odbiorca.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwisko_odbiorcy
                                                    _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(_Dokument_HA.Odbiorca.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwa_firmy_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(Wartosc_pozycji)
                                                    End If

                                                Case Nazwa_kolumny_Miasto_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Miasto = Wartosc_pozycji
                                                Case Nazwa_kolumny_Adres_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Ulica = Wartosc_pozycji
                                                Case Nazwa_kolumny_Kod_Pocztowy_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.KodPocztowy = Wartosc_pozycji

                                                Case Nazwa_kolumny_Kraj_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Kraj = Wartosc_pozycji

                                                ' The products container: each Product child becomes
                                                ' one item, and other children are ignored.
                                                Case "Products".ToUpper

                                                    '3-cia petla
                                                    For Each xml_pozycja As XmlElement In xml_pole
                                                        If xml_pozycja.Name.ToUpper = "Product".ToUpper Then
                                                            Dim _Pozycja_HA As New Dokument_HA_Class.Pozycja_HA
                                                            _Pozycja_HA.Inicjuj_Wartosci()

                                                            ' Every child of a Product is cast to XmlElement, so
                                                            ' another node type raises and fails the whole file.
                                                            For Each xml_pole_pozycji As XmlElement In xml_pozycja '4-ta petla

                                                                Dim Wartosc_pozycji2 As String = ""

                                                                If Not String.IsNullOrEmpty(xml_pole_pozycji.InnerText) Then
                                                                    ' Product fields are trimmed but keep their case, so
                                                                    ' product codes are stored as written.
                                                                    Wartosc_pozycji2 = xml_pole_pozycji.InnerText.Trim

                                                                End If

                                                                Select Case xml_pole_pozycji.Name.ToUpper
                                                                    Case Nazwa_kolumny_Kod_towaru
                                                                        _Pozycja_HA.KodTowaru = Wartosc_pozycji2

                                                                    Case Nazwa_kolumny_Cena
                                                                        If _Dokument_HA.Waluta.Trim.ToUpper = "" Or _Dokument_HA.Waluta.Trim.ToUpper = "PLN" Then
                                                                            ' The price is routed by the document's currency as
                                                                            ' read so far, so the Products element must follow
                                                                            ' the currency element for foreign prices to land in
                                                                            ' CenaWWD.
                                                                            _Pozycja_HA.CenaT = CDbl(Wartosc_pozycji2.Replace(".", ","))
                                                                        Else
                                                                            _Pozycja_HA.CenaWWD = CDbl(Wartosc_pozycji2.Replace(".", ","))
                                                                        End If

                                                                    Case Nazwa_kolumny_Ilosc
                                                                        ' Quantity and VAT rate use the same dot-to-comma
                                                                        ' swap before CDbl, so 2.5 becomes 2,5; a value CDbl
                                                                        ' cannot read raises and discards the whole file.
                                                                        _Pozycja_HA.Ilosc = CDbl(Wartosc_pozycji2.Replace(".", ","))

                                                                    Case Nazwa_kolumny_StawkaVAT
                                                                        _Pozycja_HA.StawkaVAT = CDbl(Wartosc_pozycji2.Replace(".", ","))

                                                                    Case Nazwa_kolumny_product_image_front
                                                                        If Not Wartosc_pozycji2 = "" Then
                                                                            ' An empty image field adds nothing. The configured
                                                                            ' substring is removed from the address: with the
                                                                            ' setting abc/, the value abc/img/a.png is stored as
                                                                            ' img/a.png.
                                                                            _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2.Replace(url_img_front_do_usuniecia, "")})
                                                                        End If

                                                                    Case Nazwa_kolumny_product_image_back
                                                                        If Not Wartosc_pozycji2 = "" Then
                                                                            _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2.Replace(url_img_back_do_usuniecia, "")})
                                                                        End If

                                                                    Case Else
                                                                        oo()

                                                                End Select

                                                                ' Checked after the Select, so a field listed as an
                                                                ' extra attribute is added even when it also matched
                                                                ' a known column. Listing the product-code column,
                                                                ' for example, stores the code both in KodTowaru and
                                                                ' as an attribute.
                                                                If Not Wartosc_pozycji2 = "" Then
                                                                    If Dodatkowe_atrybuty_pozycji_nazwy.Contains(xml_pole_pozycji.Name.ToUpper) Then
                                                                        _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2})
                                                                    End If
                                                                End If

                                                            Next

                                                            ' Every Product element yields an item, even one
                                                            ' whose fields matched nothing; such an item keeps
                                                            ' the values left by Inicjuj_Wartosci.
                                                            _Dokument_HA.DodajPozycje(_Pozycja_HA)

                                                        End If

                                                    Next
                                                Case Else
                                                    oo()

                                            End Select

                                            ' Same extra-attribute check for document fields. A
                                            ' field already stored as an attribute above, such as
                                            ' the status, gets a second attribute and a second
                                            ' Opis line if it is also listed. For the products
                                            ' container the value is its whole inner text.
                                            If Not Wartosc_pozycji = "" Then
                                                If Dodatkowe_atrybuty_dokumentu_nazwy.Contains(xml_pole.Name.ToUpper) Then
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & Wartosc_pozycji & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = Wartosc_pozycji})
                                                End If
                                            End If
                                        Next
                                        ' The document is added only after all its child elements
                                        ' are processed.
                                        _Dokumenty_HA.AddNew(_Dokument_HA)

                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' Reached only when every order was walked without an exception.
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_ZIELONA_32x32, "Odczytano plik.")
                    Form_Status_Dodaj_Opis("#ZOdczytano plik.")

                    _OK = True

                Catch ex2 As Exception
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Odczyt pliku z błędami!")
                    JK_Komunikat(_Tlo:=_Tlo.Kolor_Czerwony, _Ikona:=_Ikona.BLAD, Tytul:="Błąd dekodowania danych pliku XML", Opis:=ex2.Message)
                    _Dokumenty_HA = Nothing
                    _OK = False
                End Try

            ElseIf Format_pliku_do_importu = "Nowy format" Then
                oo()
                Try
                    For Each xml_wezel As Object In doc
                        If TypeOf xml_wezel Is XmlElement Then
                            If xml_wezel.Name.ToUpper = "data".ToUpper Then

                                '1-sza petla TAG CONTENT
                                For Each xml_zamowienie As XmlElement In xml_wezel

                                    TSL_Status_Ustaw_Ikone(My.Resources.Resources.STOPY_16x16)

                                    If xml_zamowienie.Name.ToUpper = "post".ToUpper Then

                                        Dim _Dokument_HA As New Dokument_HA_Class

                                        For Each xml_pole As XmlElement In xml_zamowienie '2-ga petla

                                            Dim Wartosc_pozycji As String = ""

                                            If Not String.IsNullOrEmpty(xml_pole.InnerText) Then
                                                Wartosc_pozycji = xml_pole.InnerText.ToUpper.Trim

                                            End If

                                            Select Case xml_pole.Name.ToUpper

                                                Case Nazwa_kolumny_Nr_Zamowienia
                                                    _Dokument_HA.NumerPelny = Wartosc_pozycji.Replace(".", ",")
                                                    ' The order number is kept both as the full number
                                                    ' and as the foreign document number.
                                                    _Dokument_HA.NumerObcyDokumentu = Wartosc_pozycji.Replace(".", ",")

                                                Case Nazwa_kolumny_NrID_zamowienia
                                                    ' The NrID column is read only in this layout.
                                                    _Dokument_HA.NumerIDObcegoDokumentu = Wartosc_pozycji.Replace(".", ",")

                                                Case Nazwa_kolumny_Data_sprzedazy
                                                    _Dokument_HA.Data_Dokumentu = JK_Data_Parse(Wartosc_pozycji).Value
                                                    _Dokument_HA.Data_Operacji = _Dokument_HA.Data_Dokumentu
                                                    _Dokument_HA.Data_Wystawienia = _Dokument_HA.Data_Dokumentu

                                                Case Nazwa_kolumny_Waluta
                                                    _Dokument_HA.Waluta = Wartosc_pozycji.ToString.Trim.ToUpper.Replace("PLN", "")

                                                Case Nazwa_kolumny_Metoda_platnosci
                                                    _Dokument_HA.FormaPlat = Wartosc_pozycji

                                                Case Nazwa_kolumny_Koszt_wysylki
                                                    ' The shipping cost is converted as in the earlier
                                                    ' layout, swapping dots only, without the comma
                                                    ' stripping used for product numbers below.
                                                    If Wartosc_pozycji.Replace(".", ",") <> 0 Then
                                                        Dim _Pozycja_HA1 As New Dokument_HA_Class.Pozycja_HA
                                                        _Pozycja_HA1.Inicjuj_Wartosci()

                                                        _Pozycja_HA1.KodTowaru = "Dostawa"
                                                        _Pozycja_HA1.Ilosc = 1
                                                        If _Dokument_HA.Waluta.Trim.ToUpper = "" Or _Dokument_HA.Waluta.Trim.ToUpper = "PLN" Then
                                                            _Pozycja_HA1.CenaT = CDbl(Wartosc_pozycji.Replace(".", ","))
                                                        Else
                                                            _Pozycja_HA1.CenaWWD = CDbl(Wartosc_pozycji.Replace(".", ","))
                                                        End If
                                                        _Dokument_HA.DodajPozycje(_Pozycja_HA1)
                                                    End If

                                                Case Nazwa_kolumny_Nazwa_wysylki, Nazwa_kolumny_Opis_zamowienia, Nazwa_kolumny_Status_zamowienia
                                                    If xml_pole.Name.ToUpper = Nazwa_kolumny_Status_zamowienia Then
                                                        _Dokument_HA.StatusDokumentu = Wartosc_pozycji
                                                    End If
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & Wartosc_pozycji & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = Wartosc_pozycji})

                                                Case Nazwa_kolumny_Faktura
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & IIf(Wartosc_pozycji = "1", "Tak", "Nie") & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = IIf(Wartosc_pozycji = "1", "Tak", "Nie")})

                                                Case Nazwa_kolumny_Email_platnika
                                                    _Dokument_HA.Platnik.Adres.Email = Wartosc_pozycji
                                                    _Dokument_HA.Odbiorca.Adres.Email = Wartosc_pozycji

                                                Case Nazwa_kolumny_Telefon_platnika
                                                    _Dokument_HA.Platnik.Adres.Telefon = Wartosc_pozycji
                                                    _Dokument_HA.Odbiorca.Adres.Telefon = Wartosc_pozycji

                                                Case Nazwa_kolumny_Imie_platnika
                                                    _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Dokument_HA.Platnik.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwisko_platnika
                                                    _Dokument_HA.Platnik.Nazwa_rozbij_na_123(_Dokument_HA.Platnik.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwa_firmy_platnika
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Platnik.Nazwa_rozbij_na_123(Wartosc_pozycji)
                                                    End If

                                                Case Nazwa_kolumny_NIP_platnika
                                                    _Dokument_HA.Platnik.NIP_rozbij_na_NIP_i_kraj(Wartosc_pozycji)
                                                Case Nazwa_kolumny_Miasto_platnika
                                                    _Dokument_HA.Platnik.Adres.Miasto = Wartosc_pozycji
                                                Case Nazwa_kolumny_Adres_platnika
                                                    _Dokument_HA.Platnik.Adres.Ulica = Wartosc_pozycji
                                                Case Nazwa_kolumny_Kod_Pocztowy_platnika
                                                    _Dokument_HA.Platnik.Adres.KodPocztowy = Wartosc_pozycji

                                                Case Nazwa_kolumny_Kraj_platnika
                                                    _Dokument_HA.Platnik.Adres.Kraj = Wartosc_pozycji

                                                Case Nazwa_kolumny_Telefon_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Adres.Telefon = Wartosc_pozycji
                                                    Else
                                                        _Dokument_HA.Odbiorca.Adres.Telefon = _Dokument_HA.Platnik.Adres.Telefon
                                                    End If

                                                Case Nazwa_kolumny_Email_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Adres.Email = Wartosc_pozycji
                                                    Else
                                                        _Dokument_HA.Odbiorca.Adres.Email = _Dokument_HA.Platnik.Adres.Email
                                                    End If

                                                Case Nazwa_kolumny_Imie_odbiorcy
                                                    _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(_Dokument_HA.Odbiorca.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwisko_odbiorcy
                                                    _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(_Dokument_HA.Odbiorca.Nazwa & " " & Wartosc_pozycji)

                                                Case Nazwa_kolumny_Nazwa_firmy_odbiorcy
                                                    If Not Wartosc_pozycji = "" Then
                                                        _Dokument_HA.Odbiorca.Nazwa_rozbij_na_123(Wartosc_pozycji)
                                                    End If

                                                Case Nazwa_kolumny_Miasto_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Miasto = Wartosc_pozycji
                                                Case Nazwa_kolumny_Adres_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Ulica = Wartosc_pozycji
                                                Case Nazwa_kolumny_Kod_Pocztowy_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.KodPocztowy = Wartosc_pozycji

                                                Case Nazwa_kolumny_Kraj_odbiorcy
                                                    _Dokument_HA.Odbiorca.Adres.Kraj = Wartosc_pozycji

                                                Case "OrderItems".ToUpper

                                                    '3-cia petla
                                                    For Each xml_pozycja As XmlElement In xml_pole
                                                        If xml_pozycja.Name.ToUpper = "Item".ToUpper Then
                                                            Dim _Pozycja_HA As New Dokument_HA_Class.Pozycja_HA
                                                            _Pozycja_HA.Inicjuj_Wartosci()

                                                            For Each xml_pole_pozycji As XmlElement In xml_pozycja '4-ta petla

                                                                Dim Wartosc_pozycji2 As String = ""

                                                                If Not String.IsNullOrEmpty(xml_pole_pozycji.InnerText) Then
                                                                    Wartosc_pozycji2 = xml_pole_pozycji.InnerText.Trim

                                                                End If

                                                                Select Case xml_pole_pozycji.Name.ToUpper
                                                                    Case Nazwa_kolumny_Kod_towaru
                                                                        _Pozycja_HA.KodTowaru = Wartosc_pozycji2

                                                                    Case Nazwa_kolumny_Cena
                                                                        If _Dokument_HA.Waluta.Trim.ToUpper = "" Or _Dokument_HA.Waluta.Trim.ToUpper = "PLN" Then
                                                                            ' Commas are removed first and then the dot becomes
                                                                            ' a comma: 1,234.50 becomes 1234.50, then 1234,50,
                                                                            ' which CDbl reads as 1234.5.
                                                                            _Pozycja_HA.CenaT = CDbl(Wartosc_pozycji2.Replace(",", "").Replace(".", ","))
                                                                        Else
                                                                            _Pozycja_HA.CenaWWD = CDbl(Wartosc_pozycji2.Replace(",", "").Replace(".", ","))
                                                                        End If

                                                                    Case Nazwa_kolumny_Ilosc
                                                                        ' Quantity and VAT rate use the same two-step
                                                                        ' conversion, so 2.5 becomes 2,5 before CDbl.
                                                                        _Pozycja_HA.Ilosc = CDbl(Wartosc_pozycji2.Replace(",", "").Replace(".", ","))

                                                                    Case Nazwa_kolumny_StawkaVAT
                                                                        _Pozycja_HA.StawkaVAT = CDbl(Wartosc_pozycji2.Replace(",", "").Replace(".", ","))

                                                                    Case Nazwa_kolumny_product_image_front
                                                                        If Not Wartosc_pozycji2 = "" Then
                                                                            _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2.Replace(url_img_front_do_usuniecia, "")})
                                                                        End If

                                                                    Case Nazwa_kolumny_product_image_back
                                                                        If Not Wartosc_pozycji2 = "" Then
                                                                            _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2.Replace(url_img_back_do_usuniecia, "")})
                                                                        End If

                                                                    Case Else
                                                                        oo()

                                                                End Select

                                                                If Not Wartosc_pozycji2 = "" Then
                                                                    If Dodatkowe_atrybuty_pozycji_nazwy.Contains(xml_pole_pozycji.Name.ToUpper) Then
                                                                        _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole_pozycji.Name.ToUpper, .Wartosc = Wartosc_pozycji2})
                                                                    End If
                                                                End If

                                                            Next

                                                            _Dokument_HA.DodajPozycje(_Pozycja_HA)

                                                        End If

                                                    Next
                                                Case Else
                                                    oo()

                                            End Select

                                            If Not Wartosc_pozycji = "" Then
                                                If Dodatkowe_atrybuty_dokumentu_nazwy.Contains(xml_pole.Name.ToUpper) Then
                                                    If Dopisuj_atrybuty_dokumentu_do_Opisu Then
                                                        _Dokument_HA.Opis &= xml_pole.Name.ToUpper & ":" & Wartosc_pozycji & vbNewLine
                                                    End If
                                                    _Dokument_HA.Atrybuty_AddNew(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = xml_pole.Name.ToUpper, .Wartosc = Wartosc_pozycji})
                                                End If
                                            End If
                                        Next
                                        ' The document is added after all its fields, as in the
                                        ' earlier layout.
                                        _Dokumenty_HA.AddNew(_Dokument_HA)

                                    End If
                                Next
                            End If
                        End If
                    Next

                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_ZIELONA_32x32, "Odczytano plik.")
                    Form_Status_Dodaj_Opis("#ZOdczytano plik.")

                    _OK = True

                Catch ex2 As Exception
                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Odczyt pliku z błędami!")
                    JK_Komunikat(_Tlo:=_Tlo.Kolor_Czerwony, _Ikona:=_Ikona.BLAD, Tytul:="Błąd dekodowania danych pliku XML", Opis:=ex2.Message)
                    _Dokumenty_HA = Nothing
                    _OK = False
                End Try
            End If

        Catch ex As Exception
            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.META_CZERWONA_32x32, "Odczyt pliku z błędami!")
            JK_Komunikat(_Tlo:=_Tlo.Kolor_Czerwony, _Ikona:=_Ikona.BLAD, Tytul:="Błąd struktury XML", Opis:="Błąd struktury XML " & ex.Message)
            _Dokumenty_HA = Nothing
            _OK = False
        End Try
        ' _OK keeps its default False when the format setting matched neither layout.
        Return _OK
    End Function

    ''' <summary>
    ''' Adds one document attribute with an upper-cased code and, when asked, appends a CODE:VALUE
    ''' line to Opis using the code as given. The Opis line therefore keeps the caller's case while
    ''' the attribute does not.
    ''' </summary>
    Private Sub Dodaj_Atr_Dok(ByRef _Dokument_HA As Dokument_HA_Class, _Atr_Kod As String, _Atr_Wart As String, Optional ATR_do_Opisu As Boolean = False)
        If ATR_do_Opisu Then
            _Dokument_HA.Opis &= _Atr_Kod & ":" & _Atr_Wart & vbNewLine
        End If

        _Dokument_HA.Atrybuty_AddNew(New Atrybut With {.Typ = Atrybut_Typ.Normalny, .Kod = _Atr_Kod.ToUpper, .Wartosc = _Atr_Wart})
    End Sub
    ''' <summary>
    ''' Item-level counterpart of Dodaj_Atr_Dok, writing to the item's Opis and attribute list under
    ''' the same case rules.
    ''' </summary>
    Private Sub Dodaj_Atr_Poz(ByRef _Pozycja_HA As Dokument_HA_Class.Pozycja_HA, _Atr_Kod As String, _Atr_Wart As String, Optional ATR_do_Opisu As Boolean = False)
        If ATR_do_Opisu Then
            _Pozycja_HA.Opis &= _Atr_Kod & ":" & _Atr_Wart & vbNewLine
        End If
        _Pozycja_HA.Atrybuty.DodajAtrybut(New Atrybuty_Class.Atrybut With {.Typ = Atrybuty_Class.Atrybut_Typ.Normalny, .Kod = _Atr_Kod.ToUpper, .Wartosc = _Atr_Wart})
    End Sub


    ''' <summary>
    ''' While minimized, the window leaves the taskbar and the tray icon is the way back; any other
    ''' state shows it on the taskbar again.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
        If WindowState = FormWindowState.Minimized Then
            ShowInTaskbar = False
        Else
            ShowInTaskbar = True
        End If
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Under Mono a tray icon left to the finalizer at exit hangs the process; it goes here, on the UI thread.
        NotifyIcon1.Dispose()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' Setting Normal raises SizeChanged, which puts the window back on the taskbar.
        WindowState = FormWindowState.Normal
        ' Under Mono the window can stay iconified after ShowInTaskbar changed; activating brings it back.
        Activate()
    End Sub

    ''' <summary>
    ''' Runs one FTP import pass on demand through the same routine the timer uses in FTP mode,
    ''' including the timer stop and restart.
    ''' </summary>
    Private Sub Button_Eksportuj_Click(sender As Object, e As EventArgs)
        Importuj_z_FTP()

    End Sub

    ''' <summary>
    ''' Timer handler in FTP mode. The timer is stopped for the whole run and restarted at the end,
    ''' also after an error, which goes to the status window. Each XML file in the remote folder is
    ''' downloaded, saved locally, read and turned into documents. The file is moved on the server
    ''' into the processed folder only when generation succeeds, so a failed file is tried again on
    ''' the next run.
    ''' </summary>
    Private Sub Importuj_z_FTP()
        JK_Automat1.Timer_Stop("automat wstrzymany")
        ' Gives the UI one chance to repaint before the blocking network calls that follow.
        Application.DoEvents()

        Try
            ' Local paths and server addresses are later joined by plain concatenation. Each base
            ' value is therefore passed through JK_LastChar with its separator: a backslash for
            ' the local folder, a slash for the server parts.
            Dim katalog_bufor_plikow As String = JK_LastChar(Rejestr_Odczytaj("Katalog plików na dysku").ToString.Trim, "\")
            Dim nazwa_folderu_zaimportowanych As String = JK_LastChar(Rejestr_Odczytaj("Nazwa folderu dla zaimportowanych plików").ToString.Trim, "/")
            Dim FTPAdres As String = JK_LastChar(Rejestr_Odczytaj("Adres FTP").ToString.Trim, "/")
            Dim FTPLogin As String = Rejestr_Odczytaj("Użytkownik FTP").ToString.Trim
            Dim FTPHaslo As String = Rejestr_Odczytaj("Hasło FTP").ToString.Trim
            Dim FTP_active As Boolean = Rejestr_Odczytaj("FTP active <Tak/Nie>").ToString.Trim.ToUpper = "TAK"
            ' Kept as text and converted implicitly when assigned to Timeout; a non-numeric
            ' setting raises and ends the run in the catch.
            Dim FTPTimeout As String = Rejestr_Odczytaj("FTP Timeout (ms)").ToString.Trim

            Dim _Lista_plikow_na_FTP As New List(Of String)

            ' ListDirectory returns one name per line. Every line containing .XML in any case is
            ' kept, each name once, so report.xml and report.xml.bak both qualify. Passive mode is
            ' used unless FTP active is Tak.
            Dim request As FtpWebRequest = WebRequest.Create(New Uri(FTPAdres))
            request.UsePassive = Not FTP_active
            request.Timeout = FTPTimeout
            request.Method = WebRequestMethods.Ftp.ListDirectory
            request.Credentials = New NetworkCredential(FTPLogin, FTPHaslo)

            Dim response As FtpWebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()

            Dim linia As String = ""
            Using reader As New StreamReader(responseStream)
                While Not reader.Peek = -1
                    linia = reader.ReadLine()
                    If InStr(linia.ToUpper, ".XML") > 0 Then
                        If Not _Lista_plikow_na_FTP.Contains(linia) Then
                            _Lista_plikow_na_FTP.Add(linia)
                        End If
                    End If
                End While
            End Using

            For Each nazwa_pliku In _Lista_plikow_na_FTP
                ' Names from the server become local file names. A name that does not resolve to a
                ' file inside the buffer folder, such as one starting with ..\, is skipped and
                ' stays on the server.
                If Not Plik_w_katalogu(katalog_bufor_plikow, nazwa_pliku) Then
                    Continue For
                End If

                ' The download uses a separate WebClient with the same credentials; the
                ' passive/active mode and timeout of the listing request are not applied to it.
                Dim _WebClient As New WebClient
                _WebClient.Credentials = New NetworkCredential(FTPLogin, FTPHaslo)

                Dim Zawartosc_pliku_jako_ciąg_bitów As Byte()
                Zawartosc_pliku_jako_ciąg_bitów = _WebClient.DownloadData(JK_LastChar(FTPAdres, "/") & nazwa_pliku)
                ' The bytes are decoded as UTF-8, passed through JK_Konwertuj_Tekst_WIN_UTF8 and
                ' saved with a UTF8Encoding without a byte-order mark, so the decode method reads
                ' them back as UTF-8.
                Dim Zawartosc_pliku As String = System.Text.Encoding.UTF8.GetString(Zawartosc_pliku_jako_ciąg_bitów, 0, Zawartosc_pliku_jako_ciąg_bitów.Length)

                ' An empty or blank file is neither decoded nor moved, so it is listed again on
                ' every run.
                If Zawartosc_pliku.Trim <> "" Then

                    Dim _Zapis_pliku As New System.IO.StreamWriter(katalog_bufor_plikow & nazwa_pliku, False, New UTF8Encoding())
                    Zawartosc_pliku = JK_Konwertuj_Tekst_WIN_UTF8(Zawartosc_pliku)
                    _Zapis_pliku.Write(Zawartosc_pliku)
                    _Zapis_pliku.Flush()
                    _Zapis_pliku.Close()

                    ' A file that fails to decode is likewise left in place and tried again on the
                    ' next run.
                    If Wczytaj_plik_XML_Woocommerse_dekoduj_dane(katalog_bufor_plikow & nazwa_pliku) Then

                        GroupBox3.Enabled = False
                        ' Same preparation as Button_Zapisz_Click: the session is cleared and the
                        ' controls are disabled before generation.
                        JK_OPT_Sesja = Nothing

                        JK_Powiedz()
                        If Generuj_Dokumenty_RO1(Me) Then
                            ' zmiana nazwy pliku
                            Dim _Uri As New Uri(FTPAdres & nazwa_pliku)
                            Dim _FtpRequest As FtpWebRequest = WebRequest.Create(_Uri)
                            _FtpRequest.Method = System.Net.WebRequestMethods.Ftp.Rename
                            _FtpRequest.Credentials = New NetworkCredential(FTPLogin, FTPHaslo)
                            _FtpRequest.RenameTo = "./" & nazwa_folderu_zaimportowanych & nazwa_pliku
                            Dim _FtpResponse As FtpWebResponse = CType(_FtpRequest.GetResponse(), FtpWebResponse)
                            _FtpResponse.Close()
                            oo()

                        Else
                            oo()
                        End If

                        JK_Powiedz(False)

                        ' The UI is restored after each decoded file, and Save stays off because
                        ' the automatic run has already used the decoded orders.
                        GroupBox3.Enabled = True
                        Button_Zapisz.Enabled = False
                    End If
                End If

            Next
            ' Deletion runs once after all files, only when the setting is not Nie kasuj, and only
            ' inside the processed folder.
            Dim kasowanie_starszych_plikow As String = Rejestr_Odczytaj("Kasuj zaimportowane pliki starsze niż ilość dni:").ToString.Trim
            If kasowanie_starszych_plikow.Trim.ToUpper <> "Nie kasuj".ToUpper Then

                Dim _Lista_plikow_na_FTP2 As New List(Of String)

                ' ListDirectoryDetails returns full listing lines, from which the pattern below
                ' takes the date and the name; this request does use the configured mode and
                ' timeout.
                Dim request2 As FtpWebRequest = WebRequest.Create(New Uri(JK_LastChar(FTPAdres, "/") & JK_LastChar(nazwa_folderu_zaimportowanych, "/")))
                request2.UsePassive = Not FTP_active
                request2.Timeout = FTPTimeout
                request2.Method = WebRequestMethods.Ftp.ListDirectoryDetails

                request2.Credentials = New NetworkCredential(FTPLogin, FTPHaslo)

                Dim response2 As FtpWebResponse = request2.GetResponse()
                Dim responseStream2 As Stream = response2.GetResponseStream()

                Dim linia2 As String = ""
                Using reader As New StreamReader(responseStream2)
                    While Not reader.Peek = -1
                        linia2 = reader.ReadLine()
                        If InStr(linia2.ToUpper, ".XML") > 0 Then
                            If Not _Lista_plikow_na_FTP2.Contains(linia2) Then
                                _Lista_plikow_na_FTP2.Add(linia2)
                            End If
                        End If
                    End While
                End Using

                ' The pattern expects a Unix-style listing line: group 1 is the month
                ' abbreviation, group 2 the day, group 3 a time or a year, and group 4 the name.
                ' Example: -rw-r--r-- 1 u g 1234 Mar  5 14:22 a.xml gives Mar, 5, 14:22 and a.xml.
                Dim regex_wiersza As Regex = New Regex(".{10}\s*\d\s.+\s.+\s+\d+\s([a-zA-Z]{3})(\s\d\d|\s\s\d)(\s.{5})\s*(.+)")
                Dim Match As Match

                For Each wiersz_z_ftp In _Lista_plikow_na_FTP2
                    ' A line the pattern does not match leaves the groups empty, so DateTime.Parse
                    ' raises and the rest of the deletion pass ends in the outer catch.
                    Match = regex_wiersza.Match(wiersz_z_ftp)
                    Dim dt1 As DateTime

                    ' A time in group 3 means the listing shows no year, so only day and month are
                    ' parsed and the current year applies; otherwise group 3 is the year. The time
                    ' of day is never used, so the example above becomes 5 March of this year at
                    ' midnight.
                    If Match.Groups(3).Value.Contains(":") Then
                        dt1 = DateTime.Parse(Match.Groups(2).Value.Trim & " " & Match.Groups(1).Value.Trim)
                    Else
                        dt1 = DateTime.Parse(Match.Groups(2).Value.Trim & " " & Match.Groups(1).Value.Trim & " " & Match.Groups(3).Value.Trim)
                    End If

                    ' The setting text is converted implicitly: with 3, a file dated earlier than
                    ' now minus three days is deleted.
                    If dt1 < Now.AddDays(-1 * kasowanie_starszych_plikow.Trim) Then
                        ' kasuj
                        Dim _Uri As New Uri(JK_LastChar(FTPAdres, "/") & JK_LastChar(nazwa_folderu_zaimportowanych, "/") & Match.Groups(4).Value.Trim)

                        Dim _FtpRequest As FtpWebRequest = WebRequest.Create(_Uri)
                        _FtpRequest.Method = WebRequestMethods.Ftp.DeleteFile
                        _FtpRequest.Credentials = New NetworkCredential(FTPLogin, FTPHaslo)

                        Dim _FtpResponse As FtpWebResponse = CType(_FtpRequest.GetResponse(), FtpWebResponse)
                        _FtpResponse.Close()
                        oo()

                    End If
                Next


            End If

        Catch ex2 As Exception
            oo()
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!", ex2)
            JK_Powiedz(False)
            GroupBox3.Enabled = True
        End Try

        ' Reached on both paths, since the catch does not rethrow.
        JK_Automat1.Timer_Start()

    End Sub

    ''' <summary>
    ''' Timer handler in URL mode. It downloads one order file, decodes it and generates documents.
    ''' After successful generation it can write ListaStatusow to an XML file and upload that file
    ''' by FTP. The timer is stopped for the run and started again even after an error.
    ''' </summary>
    Private Sub Importuj_z_URL()
        JK_Automat1.Timer_Stop("automat wstrzymany")
        Application.DoEvents()

        Try
            ' These ServicePointManager settings are process-wide and apply to every later
            ' connection in the process, not only to this download; SecurityProtocol is set to TLS
            ' 1.2 alone.
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Dim URL_pliku_z_zamówieniami As String = Rejestr_Odczytaj("Adres URL pliku z zamówieniami").ToString.Trim
            Dim katalog_bufor_plikow_URL As String = JK_LastChar(Rejestr_Odczytaj("Katalog plików tymczasowych"), "\")

            ' Only the exact text Tak enables the upload.
            Dim export_plikow_na_FTP_active As Boolean = Rejestr_Odczytaj("Czy wysyłać dane na FTP (wysyłanie)").ToString.Trim = "Tak"
            Dim katalog_bufor_plikow_XML_FTP_Export As String = JK_LastChar(Rejestr_Odczytaj("Katalog plików tymczasowych (wysyłanie)"), "\")
            Dim plik_do_FTP_Export As String = Rejestr_Odczytaj("Nazwa pliku (wysyłanie)").ToString.Trim
            Dim FTPAdres_FTP_Export As String = JK_LastChar(Rejestr_Odczytaj("Adres FTP (wysyłanie)").ToString.Trim, "/")
            Dim FTPLogin_FTP_Export As String = Rejestr_Odczytaj("Użytkownik FTP (wysyłanie)").ToString.Trim
            Dim FTPHaslo_FTP_Export As String = Rejestr_Odczytaj("Hasło FTP (wysyłanie)").ToString.Trim
            Dim FTP_active_FTP_Export As Boolean = Rejestr_Odczytaj("FTP active <Tak/Nie> (wysyłanie)").ToString.Trim.ToUpper = "TAK"
            Dim FTPTimeout_FTP_Export As String = Rejestr_Odczytaj("FTP Timeout (ms) (wysyłanie)").ToString.Trim

            Dim _WebClient As New WebClient
            Dim Zawartosc_pliku_jako_tekst As String

            ' The whole response is read into memory; a blank response skips decoding and
            ' generation for this run.
            Zawartosc_pliku_jako_tekst = _WebClient.DownloadString(URL_pliku_z_zamówieniami)

            If Zawartosc_pliku_jako_tekst.Trim <> "" Then

                ' Always the same local name, so each run overwrites the previous download.
                Dim _Zapis_pliku As New System.IO.StreamWriter(katalog_bufor_plikow_URL & "JK_Import_RO.xml", False, New UTF8Encoding())
                _Zapis_pliku.Write(Zawartosc_pliku_jako_tekst)
                _Zapis_pliku.Flush()
                _Zapis_pliku.Close()

                If Wczytaj_plik_XML_Woocommerse_dekoduj_dane(katalog_bufor_plikow_URL & "JK_Import_RO.xml") Then

                    GroupBox3.Enabled = False
                    JK_OPT_Sesja = Nothing

                    JK_Powiedz()
                    ' Statuses are uploaded only after generation reports success; a failed
                    ' generation skips the upload.
                    If Generuj_Dokumenty_RO1(Me) Then

                        If export_plikow_na_FTP_active Then

                            Form_Status_Dodaj_Opis("#SWysyłka danych na FTP...")
                            TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.ICO_Info_16x16x32bit, "Wysyłka danych na FTP...")
                            Try
                                ' With no entries, nothing is written or uploaded, and the status
                                ' says so.
                                If ListaStatusow.Count = 0 Then
                                    Form_Status_Dodaj_Opis("#PBrak danych do wysłania.")
                                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.Uwaga_16x16, "Brak danych do wysłania.")
                                Else
                                    ' The file is built by concatenation: a data root with one
                                    ' post per entry, holding the key in OrderID and the value in
                                    ' OrderStatus. Example: an entry with key 123 and value
                                    ' completed produces a post holding OrderID 123 and
                                    ' OrderStatus completed.
                                    Dim _Zawartosc_statusy As String = ""
                                    _Zawartosc_statusy &= "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine
                                    _Zawartosc_statusy &= "<data>" & vbNewLine
                                    For Each xkm_status As KeyValuePair(Of String, String) In ListaStatusow

                                        _Zawartosc_statusy &= "  <post>" & vbNewLine

                                        _Zawartosc_statusy &= "    <OrderID>" & xkm_status.Key & "</OrderID>" & vbNewLine
                                        _Zawartosc_statusy &= "    <OrderStatus>" & xkm_status.Value & "</OrderStatus>" & vbNewLine

                                        _Zawartosc_statusy &= "  </post>" & vbNewLine

                                    Next
                                    _Zawartosc_statusy &= "</data>"

                                    oo()

                                    Dim _Plik As String = JK_LastChar(katalog_bufor_plikow_XML_FTP_Export, "\") & plik_do_FTP_Export

                                    ' This StreamWriter overload writes UTF-8 without a byte-order
                                    ' mark, matching the encoding named in the declaration at the
                                    ' top of the text.
                                    Dim writer As StreamWriter = New StreamWriter(_Plik, False)
                                    writer.Write(_Zawartosc_statusy)
                                    writer.Flush()
                                    writer.Close()

                                    ' The file is uploaded under the same name to the configured
                                    ' server folder, with the configured passive mode and timeout.
                                    Dim source As Uri = New Uri(FTPAdres_FTP_Export & plik_do_FTP_Export)
                                    Dim upload = CType(FtpWebRequest.Create(source), FtpWebRequest)
                                    upload.Method = WebRequestMethods.Ftp.UploadFile
                                    upload.Credentials = New System.Net.NetworkCredential(FTPLogin_FTP_Export, FTPHaslo_FTP_Export)
                                    upload.UsePassive = Not FTP_active_FTP_Export
                                    upload.Timeout = FTPTimeout_FTP_Export

                                    ' Copy the contents of the file to the request stream.
                                    Using sourceStream As Stream = File.OpenRead(_Plik)
                                        ' Data goes through the request stream, and closing it at
                                        ' the end of the Using completes the upload.
                                        Using requestStream As Stream = upload.GetRequestStream()
                                            sourceStream.CopyTo(requestStream)
                                        End Using
                                    End Using

                                    oo()

                                    Form_Status_Dodaj_Opis("   Dane wysłane na FTP.")
                                    TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.ICO_Info_16x16x32bit, "   Dane wysłane na FTP.")

                                End If
                                Form_Status_Dodaj_Opis("#SKoniec wysyłki danych na FTP.")
                                TSL_Status_Ustaw_IkoneTekst(Me, My.Resources.Resources.ZAPISZ_OK, "Koniec wysyłki danych na FTP.")

                            Catch ex As Exception
                                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd wysyłki na FTP! ", ex)
                                TSL_Status.Text = "Błąd wysyłki na FTP! "
                                TSL_Status_Ustaw_Ikone(My.Resources.Resources.Uwaga_24x24, True)
                            End Try
                        End If
                        oo()

                    Else
                        oo()
                    End If

                    JK_Powiedz(False)

                    GroupBox3.Enabled = True
                    ' As in the FTP routine, Save stays off after an automatic run.
                    Button_Zapisz.Enabled = False
                End If
            End If


        Catch ex2 As Exception
            oo()
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!", ex2)

        End Try

        JK_Automat1.Timer_Start()

    End Sub

    ''' <summary>
    ''' Returns True only when katalog &amp; nazwa resolves to a path strictly inside katalog. Both
    ''' paths are normalised with Path.GetFullPath, and the folder gets a trailing separator, so
    ''' C:\tmp does not accept a sibling such as C:\tmp2. With katalog C:\tmp\, a.xml gives True,
    ''' ..\a.xml resolves to C:\a.xml and gives False, and an empty name resolves to the folder
    ''' itself and fails the length test. Any exception from GetFullPath gives False.
    ''' </summary>
    Private Function Plik_w_katalogu(katalog As String, nazwa As String) As Boolean
        Try
            Dim _Katalog As String = Path.GetFullPath(katalog & ".")
            If Not _Katalog.EndsWith(Path.DirectorySeparatorChar.ToString) Then
                _Katalog &= Path.DirectorySeparatorChar
            End If
            Dim _Plik As String = Path.GetFullPath(katalog & nazwa)
            Return _Plik.Length > _Katalog.Length AndAlso _Plik.StartsWith(_Katalog, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub JK_Automat1_Load(sender As Object, e As EventArgs) Handles JK_Automat1.Load

    End Sub
End Class
