Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports JK_Bibliotekax_4
Imports JK_Import_RO_Woocommerce

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each test on one thread, as the program runs on its own UI thread (My.Forms keeps one
''' Form1 per thread), against a fresh copy of the stand-in's sample company.
''' </summary>
Friend Module Pomocnik
    Private ReadOnly Kolejka As New BlockingCollection(Of Action)
    Private ReadOnly Watek As Thread = Uruchom_Watek()

    Private Function Uruchom_Watek() As Thread
        Dim _Watek As New Thread(Sub()
                                     For Each Dzialanie In Kolejka.GetConsumingEnumerable()
                                         Dzialanie()
                                     Next
                                 End Sub) With {.IsBackground = True}
        _Watek.SetApartmentState(ApartmentState.STA)
        _Watek.Start()
        Return _Watek
    End Function

    ''' <summary>Runs the test's body on the UI thread with default settings and a new company; exceptions come back.</summary>
    Public Sub Na_Watku_UI(Dzialanie As Action)
        Dim Blad As Exception = Nothing
        Using Gotowe As New ManualResetEventSlim
            Kolejka.Add(Sub()
                            Try
                                Dzialanie()
                            Catch ex As Exception
                                Blad = ex
                            Finally
                                Gotowe.Set()
                            End Try
                        End Sub)
            If Not Gotowe.Wait(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("The test's body did not end: a window left open?")
        End Using
        If Blad IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(Blad).Throw()
    End Sub

    Public Katalog_Firmy As String

    ''' <summary>A copy of the sample company in a new folder, which the stand-in then reads.</summary>
    Public Function Nowa_Firma() As String
        Katalog_Firmy = Nowy_Katalog()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmy", "DEMO.xml"), Path.Combine(Katalog_Firmy, "DEMO.xml"))
        Environment.SetEnvironmentVariable("CDN_FIRMY", Katalog_Firmy)
        Return Katalog_Firmy
    End Function

    ''' <summary>A new empty folder in the temporary folder.</summary>
    Public Function Nowy_Katalog() As String
        Dim Katalog = Path.Combine(Path.GetTempPath(), "jk_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Katalog)
        Return Katalog
    End Function

    Public Function Firma() As XDocument
        Return XDocument.Load(Path.Combine(Katalog_Firmy, "DEMO.xml"))
    End Function

    Public Function Dokumenty_RO() As List(Of XElement)
        Return Firma().Root.Element("DokumentyHaMag").Elements("DokumentHaMag").ToList
    End Function

    ''' <summary>Form1 as the program makes it, with every setting at its default (and Zmiany on top) and a new company.</summary>
    Public Function Nowy_Form1(Optional Zmiany As Dictionary(Of String, String) = Nothing) As Form1
        Nowa_Firma()
        If MyApp_Par_Dodatkowe.Lista.Count = 0 Then JK_Import_RO_Woocommerce.My.MyProject.Forms.Form1.Dispose()
        JK_Import_RO_Woocommerce.My.MyProject.Forms.Form1 = Nothing
        For Each Parametr In MyApp_Par_Dodatkowe.Lista
            Rejestr_Zapisz(Parametr.Nazwa, Parametr.Wartosc_Domyslna)
        Next
        For Each Zmiana In If(Zmiany, New Dictionary(Of String, String))
            Rejestr_Zapisz(Zmiana.Key, Zmiana.Value)
        Next
        Dim Forma = JK_Import_RO_Woocommerce.My.MyProject.Forms.Form1
        Forma.Show()
        Application.DoEvents()
        Return Forma
    End Function

    ''' <summary>
    ''' Runs Dzialanie; each modal window it opens, the topmost first, is handed to Okno, else closed. Returns their titles, once each.
    ''' A window is handled from the message loop, one step at a time, so that a notice it brings reaches the timer too.
    ''' </summary>
    Public Function Z_Oknami(Dzialanie As Action, Optional Okno As Action(Of Form) = Nothing) As List(Of String)
        Dim Tytuly As New List(Of String)
        Dim Widziane As New HashSet(Of Form)
        Dim W_Toku As New HashSet(Of Form)
        Dim Zegar As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler Zegar.Tick, Sub()
                                   Dim _Okno = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                   If _Okno Is Nothing OrElse Not W_Toku.Add(_Okno) Then Return
                                   If Widziane.Add(_Okno) Then Tytuly.Add(_Okno.Text)
                                   _Okno.BeginInvoke(New Action(Sub()
                                                                    Try
                                                                        If Okno IsNot Nothing Then Okno(_Okno) Else _Okno.Close()
                                                                    Finally
                                                                        W_Toku.Remove(_Okno)
                                                                    End Try
                                                                End Sub))
                               End Sub
        Zegar.Start()
        Try
            Dzialanie()
        Finally
            Zegar.Dispose()
        End Try
        Return Tytuly
    End Function

    ''' <summary>Lets the window manager and the form handle what a step set off, until Gotowe holds or 10 s have passed.</summary>
    Public Sub Czekaj(Gotowe As Func(Of Boolean))
        Dim Koniec = Now.AddSeconds(10)
        Do Until Gotowe() OrElse Now > Koniec
            Thread.Sleep(50)
            Application.DoEvents()
        Loop
    End Sub

    Public Function Kontrolki(Rodzic As Control) As IEnumerable(Of Control)
        Return Rodzic.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Kontrolki(c)))
    End Function

    ''' <summary>The user's way to read a file: the button, the file's own small folder and then its path typed into the dialog, Open.</summary>
    Public Function Wczytaj_Plik(Forma As Form1, Zawartosc As String) As List(Of String)
        Dim Plik = IO.Path.Combine(Nowy_Katalog(), "zamowienia.xml")
        IO.File.WriteAllText(Plik, Zawartosc)
        Dim Nazwa As ComboBox = Nothing
        Return Z_Oknami(Sub() Forma.Button_Wczytaj.PerformClick(),
                        Sub(Okno)
                            Dim Otworz = Kontrolki(Okno).OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open")
                            If Otworz Is Nothing Then
                                ' The program's message, or a notice of the dialog's own (as over a folder that is gone): OK.
                                Kontrolki(Okno).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                                Return
                            End If
                            If Nazwa Is Nothing Then Nazwa = Kontrolki(Okno).OfType(Of ComboBox).First(Function(c) c.Text = "*.xml")
                            Nazwa.Text = IO.Path.GetDirectoryName(Plik)
                            Otworz.PerformClick()
                            Nazwa.Text = Plik
                            Otworz.PerformClick()
                        End Sub)
    End Function

    Public Function Prywatna(Obiekt As Object, Nazwa As String, ParamArray Argumenty As Object()) As Object
        Return Obiekt.GetType.GetMethod(Nazwa, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Obiekt, Argumenty)
    End Function

    ''' <summary>The handlers that Form1_Load joined to the automat's WykonajAkcje.</summary>
    Public Function Akcje_Automatu(Forma As Form1) As JK_Automat.WykonajAkcjeEventHandler
        Return CType(GetType(JK_Automat).GetField("WykonajAkcjeEvent", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Forma.JK_Automat1), JK_Automat.WykonajAkcjeEventHandler)
    End Function
End Module
