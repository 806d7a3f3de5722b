' STAND-IN for the ERP's COM API (namespace CDNBase): not the ERP. It keeps one company in one XML
' file and does only what this program calls: log in, sessions, collections found by the code's own
' filters, new records and Save. The folder of companies is the environment variable CDN_FIRMY, else
' the Firmy folder beside this assembly (the build copies the sample company there).
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace CDNBase

    Public Class ApplicationClass
        ''' <summary>Opens the company file and checks the operator; throws when either fails.</summary>
        Public Function Login(Kod_Operatora As String, Haslo As String, Nazwa_Firmy As String) As ILogin
            Dim _Firma As New Firma(Nazwa_Firmy)
            Dim _Operator = _Firma.Sekcja("Operatorzy").Elements().FirstOrDefault(Function(o) String.Equals(o.@Ope_Kod, Kod_Operatora, StringComparison.OrdinalIgnoreCase))
            If _Operator Is Nothing OrElse _Operator.@Ope_Haslo <> If(Haslo, "") Then
                Throw New UnauthorizedAccessException("Nieprawidłowy operator lub hasło: " & Kod_Operatora)
            End If
            Return New Login(_Firma)
        End Function
    End Class

    Public Interface ILogin
        Function CreateSession() As AdoSession
    End Interface

    Friend Class Login
        Implements ILogin
        Private ReadOnly _Firma As Firma

        Friend Sub New(Firma As Firma)
            _Firma = Firma
        End Sub

        Public Function CreateSession() As AdoSession Implements ILogin.CreateSession
            Return New AdoSession(_Firma)
        End Function
    End Class

    Friend Class Firma
        Private ReadOnly _Plik As String
        Private ReadOnly _Dane As XDocument

        Friend Sub New(Nazwa As String)
            Dim Katalog = Environment.GetEnvironmentVariable("CDN_FIRMY")
            If String.IsNullOrEmpty(Katalog) Then Katalog = Path.Combine(Path.GetDirectoryName(GetType(Firma).Assembly.Location), "Firmy")
            _Plik = Path.Combine(Katalog, Nazwa & ".xml")
            If Not File.Exists(_Plik) Then Throw New FileNotFoundException("Brak firmy: " & Nazwa, _Plik)
            _Dane = XDocument.Load(_Plik)
        End Sub

        Friend Function Sekcja(Nazwa As String) As XElement
            Return Rekord.Podelement(_Dane.Root, Nazwa)
        End Function

        Friend Sub Zapisz()
            _Dane.Save(_Plik)
        End Sub
    End Class

    Public Class AdoSession
        Friend ReadOnly Firma As Firma
        Private ReadOnly _Nowe As New List(Of Rekord)

        Friend Sub New(Firma As Firma)
            Me.Firma = Firma
        End Sub

        Public Function CreateObject(Nazwa As String, Optional Argument As Object = Nothing) As Object
            Select Case Nazwa
                Case "CDN.Kontrahenci" : Return New Kolekcja(Me, Firma.Sekcja("Kontrahenci"), "Kontrahent", GetType(CDNHeal.Kontrahent))
                Case "CDN.Towary" : Return New CDNTwrb1.Towary(Me, Firma.Sekcja("Towary"))
                Case "CDN.Waluty" : Return New Kolekcja(Me, Firma.Sekcja("Waluty"), "Waluta", GetType(Rekord))
                Case "CDN.FormyPlatnosci" : Return New Kolekcja(Me, Firma.Sekcja("FormyPlatnosci"), "FormaPlatnosci", GetType(Rekord))
                Case "CDN.DefinicjeDokumentow" : Return New Kolekcja(Me, Firma.Sekcja("DefinicjeDokumentow"), "DefinicjaDokumentu", GetType(Rekord))
                Case "CDN.DokumentyHaMag" : Return New CDNHlmn.DokumentyHaMag(Me, Firma.Sekcja("DokumentyHaMag"))
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & Nazwa)
        End Function

        Friend Sub Dodaj(Nowy As Rekord)
            _Nowe.Add(Nowy)
        End Sub

        ''' <summary>Checks the session's new records, adds those not yet added to the company and writes its file.</summary>
        Public Sub Save()
            For Each _Rekord In _Nowe
                _Rekord.Przed_Zapisem()
            Next
            For Each _Rekord In _Nowe
                If _Rekord.Dane.Parent Is Nothing Then _Rekord.Sekcja.Add(_Rekord.Dane)
            Next
            Firma.Zapisz()
        End Sub
    End Class

    Public Interface ICollection
        Default ReadOnly Property Item(Filtr As Object) As Object
        Function AddNew(Optional Argument As Object = Nothing) As Object
    End Interface

    Public Class Kolekcja
        Implements ICollection, IEnumerable
        Private ReadOnly _Sesja As AdoSession
        Private ReadOnly _Kontener As XElement
        Private ReadOnly _Nazwa_Elementu As String
        Private ReadOnly _Typ As Type
        Private ReadOnly _Od_Razu As Boolean

        ''' <summary>Od_Razu: a new record is part of its owner at once (items, attributes), else at Save.</summary>
        Friend Sub New(Sesja As AdoSession, Kontener As XElement, Nazwa_Elementu As String, Typ As Type, Optional Od_Razu As Boolean = False)
            _Sesja = Sesja
            _Kontener = Kontener
            _Nazwa_Elementu = Nazwa_Elementu
            _Typ = Typ
            _Od_Razu = Od_Razu
        End Sub

        ''' <summary>The first record that every "Pole = 'tekst'" or "Pole = liczba" of the filter matches, case ignored.</summary>
        Default Public ReadOnly Property Item(Filtr As Object) As Object Implements ICollection.Item
            Get
                ' Only pairs of the form field = 'text' or field = whole number are taken from the
                ' filter, and a record must match every one of them, so OR, other comparison
                ' operators and any other text in the filter are ignored; the ERP instead runs the
                ' filter as a condition of its SQL query.
                Dim Warunki = Regex.Matches(CStr(Filtr), "(\w+)\s*=\s*('(?:[^']|'')*'|-?\d+)").Cast(Of Match)().ToList()
                For Each _Element In _Kontener.Elements(_Nazwa_Elementu)
                    If Warunki.All(Function(m) Pasuje(_Element, m)) Then Return Opakuj(_Element)
                Next
                Throw New KeyNotFoundException("Nie znaleziono rekordu: " & CStr(Filtr))
            End Get
        End Property

        Private Shared Function Pasuje(_Element As XElement, Warunek As Match) As Boolean
            Dim Wartosc = Warunek.Groups(2).Value
            Dim Tekst = Wartosc.StartsWith("'")
            If Tekst Then Wartosc = Wartosc.Substring(1, Wartosc.Length - 2).Replace("''", "'")
            Dim Pole = If(_Element.Attribute(Warunek.Groups(1).Value)?.Value, If(Tekst, "", "0"))
            Return String.Equals(Pole.Trim, Wartosc.Trim, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Opakuj(_Element As XElement) As Rekord
            Dim _Rekord = CType(Activator.CreateInstance(_Typ), Rekord)
            _Rekord.Dane = _Element
            _Rekord.Sesja = _Sesja
            _Rekord.Sekcja = _Kontener
            Return _Rekord
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Kontener.Elements(_Nazwa_Elementu).Select(Function(e) Opakuj(e)).ToList().GetEnumerator()
        End Function

        Public Function AddNew(Optional Argument As Object = Nothing) As Object Implements ICollection.AddNew
            Dim _Rekord = Opakuj(New XElement(_Nazwa_Elementu))
            If _Od_Razu Then _Kontener.Add(_Rekord.Dane) Else _Sesja.Dodaj(_Rekord)
            Return _Rekord
        End Function
    End Class

    ''' <summary>One record of the company file: its fields are the XML element's attributes.</summary>
    Public Class Rekord
        Friend Dane As XElement
        Friend Sesja As AdoSession
        Friend Sekcja As XElement

        Friend Shared Function Podelement(Rodzic As XElement, Nazwa As String) As XElement
            If Rodzic.Element(Nazwa) Is Nothing Then Rodzic.Add(New XElement(Nazwa))
            Return Rodzic.Element(Nazwa)
        End Function

        Friend Function Pobierz(Nazwa As String) As String
            Return If(Dane.Attribute(Nazwa)?.Value, "")
        End Function

        Friend Function Liczba(Nazwa As String) As Double
            Dim Tekst = Pobierz(Nazwa)
            Return If(Tekst = "", 0, Double.Parse(Tekst, CultureInfo.InvariantCulture))
        End Function

        Friend Function Data(Nazwa As String) As Date
            Dim Tekst = Pobierz(Nazwa)
            Return If(Tekst = "", Date.MinValue, Date.Parse(Tekst, CultureInfo.InvariantCulture))
        End Function

        Friend Sub Ustaw(Nazwa As String, Wartosc As Object)
            Dane.SetAttributeValue(Nazwa, If(TypeOf Wartosc Is Date, CDate(Wartosc).ToString("yyyy-MM-dd"), Convert.ToString(Wartosc, CultureInfo.InvariantCulture)))
        End Sub

        Friend Function Podkolekcja(Nazwa As String, Nazwa_Elementu As String, Typ As Type) As Kolekcja
            Return New Kolekcja(Sesja, Podelement(Dane, Nazwa), Nazwa_Elementu, Typ, True)
        End Function

        ''' <summary>What Save checks and fills before a new record joins the company.</summary>
        Friend Overridable Sub Przed_Zapisem()
        End Sub
    End Class

End Namespace
