Imports System.IO
Imports JK_Import_RO_Woocommerce

''' <summary>The automat's tick in FTP and in URL mode, as Form1_Load joined it, against an FTP server on this machine.</summary>
Public Class Test_Automat
    Implements IDisposable
    ''' <summary>
    ''' Holds the FTP server process started by the constructor; Dispose kills it.
    ''' </summary>
    Private ReadOnly Serwer As Process
    Private ReadOnly Port As Integer
    Private ReadOnly Katalog_Serwera As String = Nowy_Katalog()

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own FTP server and root
    ''' folder. A free port is found by letting the system pick one for a listener on port 0, then
    ''' releasing it just before the server takes it.
    ''' </summary>
    Public Sub New()
        Dim Wolny As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Wolny.Start()
        Port = CType(Wolny.LocalEndpoint, Net.IPEndPoint).Port
        Wolny.Stop()
        ' pyftpdlib serves Katalog_Serwera on loopback with one writable account (-w). Its log
        ' goes to stderr, which is read asynchronously so that a full pipe cannot stall the
        ' server.
        Serwer = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {Port} -u jan -P tajne -d {Katalog_Serwera} -w") With {.UseShellExecute = False, .RedirectStandardError = True})
        Serwer.BeginErrorReadLine()
        ' Polls up to 100 times, 100 ms apart, until a TCP connection succeeds. If the server
        ' never listens, the loop just ends and the test fails at its first FTP step.
        For i = 1 To 100
            Try
                Using Proba As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit For
            Catch ex As Exception
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test. Waiting for exit lets the process release its port and folder
        ' before the next instance starts its own.
        Serwer.Kill()
        Serwer.WaitForExit()
    End Sub

    <Fact>
    Public Sub Automat_FTP_pobiera_importuje_przenosi_i_kasuje_stare_przetworzone()
        Directory.CreateDirectory(Path.Combine(Katalog_Serwera, "Wczytane"))
        File.WriteAllText(Path.Combine(Katalog_Serwera, "zamowienia.xml"), Test_Zadania.Dwa_Zamowienia)
        ' With the limit set below to 3 days, stary.xml, dated 10 days back, is old enough to be
        ' deleted, while swiezy.xml, written now, must stay.
        File.WriteAllText(Path.Combine(Katalog_Serwera, "Wczytane", "stary.xml"), "<Orders />")
        File.SetLastWriteTime(Path.Combine(Katalog_Serwera, "Wczytane", "stary.xml"), Now.AddDays(-10))
        File.WriteAllText(Path.Combine(Katalog_Serwera, "Wczytane", "swiezy.xml"), "<Orders />")
        Dim Katalog_Lokalny = Nowy_Katalog()
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1(New Dictionary(Of String, String) From {
                            {"Adres FTP", $"ftp://127.0.0.1:{Port}/"}, {"Użytkownik FTP", "jan"}, {"Hasło FTP", "tajne"},
                            {"Katalog plików na dysku", Katalog_Lokalny}, {"Kasuj zaimportowane pliki starsze niż ilość dni:", "3"}})
                        ' Calls the handlers the automat would run on a tick, synchronously, so
                        ' the import has ended by the time the count is checked.
                        Akcje_Automatu(Forma).Invoke()
                        Assert.Equal(2, Dokumenty_RO().Count)
                    End Sub)
        Assert.True(File.Exists(Path.Combine(Katalog_Lokalny, "zamowienia.xml")))
        ' Only Wczytane stays in the root: the order file was moved, not copied.
        Assert.Equal({"Wczytane"}, Directory.GetFileSystemEntries(Katalog_Serwera).Select(Function(p) Path.GetFileName(p)))
        ' swiezy.xml stays and the imported file is moved in, while stary.xml is gone because 10
        ' days exceeds the 3-day limit. The names are sorted so listing order does not matter.
        Assert.Equal({"swiezy.xml", "zamowienia.xml"}, Directory.GetFiles(Path.Combine(Katalog_Serwera, "Wczytane")).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Automat_URL_pobiera_importuje_i_wysyla_statusy_na_FTP()
        Dim Katalog_Lokalny = Nowy_Katalog()
        ' In URL mode the order file is fetched from a file: URI of a local path, so no web server
        ' is needed.
        Dim Plik_URL = Path.Combine(Nowy_Katalog(), "sklep.xml")
        File.WriteAllText(Plik_URL, Test_Zadania.Dwa_Zamowienia)
        Na_Watku_UI(Sub()
                        Dim Forma = Nowy_Form1(New Dictionary(Of String, String) From {
                            {"Import danych z:", "linku URL"}, {"Adres URL pliku z zamówieniami", New Uri(Plik_URL).AbsoluteUri},
                            {"Katalog plików tymczasowych", Katalog_Lokalny}, {"Czy wysyłać dane na FTP (wysyłanie)", "Tak"},
                            {"Katalog plików tymczasowych (wysyłanie)", Katalog_Lokalny}, {"Adres FTP (wysyłanie)", $"ftp://127.0.0.1:{Port}"},
                            {"Użytkownik FTP (wysyłanie)", "jan"}, {"Hasło FTP (wysyłanie)", "tajne"}})
                        Akcje_Automatu(Forma).Invoke()
                        Assert.Equal(2, Dokumenty_RO().Count)
                    End Sub)
        ' The statuses go up to the FTP root as one file whose posts pair each OrderID with its
        ' OrderStatus.
        Dim Statusy = XDocument.Load(Path.Combine(Katalog_Serwera, "JK_Import_RO_Woocommerce.xml"))
        Assert.Equal({"1001=wc-checkout-draft", "1002=wc-checkout-draft"}, Statusy.<data>.<post>.Select(Function(p) p.<OrderID>.Value & "=" & p.<OrderStatus>.Value))
    End Sub

End Class
