' STAND-IN for the ERP's COM API (namespaces CDNHlmn, CDNTwrb1, OP_KASBOLib: documents, items,
' products, numbering): not the ERP. IDokumentHaMag, an interface in the ERP, is a class here.
Imports CDNBase
Imports CDNHeal

Namespace CDNHlmn

    Public Class DokumentyHaMag
        Inherits Kolekcja

        Friend Sub New(Sesja As AdoSession, Kontener As XElement)
            MyBase.New(Sesja, Kontener, "DokumentHaMag", GetType(IDokumentHaMag))
        End Sub
    End Class

    Public Class IDokumentHaMag
        Inherits Rekord
        Private _Podmiot As IKontrahent
        Private _Odbiorca As IKontrahent
        Private _Waluta As Object
        Private _FormaPlatnosci As Object
        Private _Numerator As OP_KASBOLib.Numerator

        Public Property NumerObcy As String
            Get
                Return Pobierz("TrN_NumerObcy")
            End Get
            Set(value As String)
                Ustaw("TrN_NumerObcy", value)
            End Set
        End Property

        Public Property PodNazwa1 As String
            Get
                Return Pobierz("TrN_PodNazwa1")
            End Get
            Set(value As String)
                Ustaw("TrN_PodNazwa1", value)
            End Set
        End Property

        Public Property PodNazwa2 As String
            Get
                Return Pobierz("TrN_PodNazwa2")
            End Get
            Set(value As String)
                Ustaw("TrN_PodNazwa2", value)
            End Set
        End Property

        Public Property PodNazwa3 As String
            Get
                Return Pobierz("TrN_PodNazwa3")
            End Get
            Set(value As String)
                Ustaw("TrN_PodNazwa3", value)
            End Set
        End Property

        Public Property PodNipKraj As String
            Get
                Return Pobierz("TrN_PodNipKraj")
            End Get
            Set(value As String)
                Ustaw("TrN_PodNipKraj", value)
            End Set
        End Property

        Public Property OdbNazwa1 As String
            Get
                Return Pobierz("TrN_OdbNazwa1")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbNazwa1", value)
            End Set
        End Property

        Public Property OdbNazwa2 As String
            Get
                Return Pobierz("TrN_OdbNazwa2")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbNazwa2", value)
            End Set
        End Property

        Public Property OdbNazwa3 As String
            Get
                Return Pobierz("TrN_OdbNazwa3")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbNazwa3", value)
            End Set
        End Property

        Public Property OdbNipE As String
            Get
                Return Pobierz("TrN_OdbNip")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbNip", value)
            End Set
        End Property

        Public Property OdbNipKraj As String
            Get
                Return Pobierz("TrN_OdbNipKraj")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbNipKraj", value)
            End Set
        End Property

        Public Property OdbTelefon As String
            Get
                Return Pobierz("TrN_OdbTelefon")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbTelefon", value)
            End Set
        End Property

        Public Property OdbEmail As String
            Get
                Return Pobierz("TrN_OdbEmail")
            End Get
            Set(value As String)
                Ustaw("TrN_OdbEmail", value)
            End Set
        End Property

        Public Property Uwagi As String
            Get
                Return Pobierz("TrN_Uwagi")
            End Get
            Set(value As String)
                Ustaw("TrN_Uwagi", value)
            End Set
        End Property

        Public Property Rodzaj As Integer
            Get
                Return CInt(Liczba("TrN_Rodzaj"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_Rodzaj", value)
            End Set
        End Property

        Public Property TypDokumentu As Integer
            Get
                Return CInt(Liczba("TrN_TypDokumentu"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_TypDokumentu", value)
            End Set
        End Property

        Public Property Export As Integer
            Get
                Return CInt(Liczba("TrN_Export"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_Export", value)
            End Set
        End Property

        Public Property RozliczamPodatekWOSS As Integer
            Get
                Return CInt(Liczba("TrN_RozliczamPodatekWOSS"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_RozliczamPodatekWOSS", value)
            End Set
        End Property

        Public Property TypNB As Integer
            Get
                Return CInt(Liczba("TrN_TypNB"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_TypNB", value)
            End Set
        End Property

        Public Property Bufor As Integer
            Get
                Return CInt(Liczba("TrN_Bufor"))
            End Get
            Set(value As Integer)
                Ustaw("TrN_Bufor", value)
            End Set
        End Property

        Public Property DataSprzedazy As Date
            Get
                Return Data("TrN_DataSprzedazy")
            End Get
            Set(value As Date)
                Ustaw("TrN_DataSprzedazy", value)
            End Set
        End Property

        Public Property DataWys As Date
            Get
                Return Data("TrN_DataWys")
            End Get
            Set(value As Date)
                Ustaw("TrN_DataWys", value)
            End Set
        End Property

        Public ReadOnly Property NumerPelny As String
            Get
                Return Pobierz("TrN_NumerPelny")
            End Get
        End Property

        Public ReadOnly Property PodAdres As Adres
            Get
                Return New Adres(Me, "TrN_Pod")
            End Get
        End Property

        Public ReadOnly Property OdbAdres As Adres
            Get
                Return New Adres(Me, "TrN_Odb")
            End Get
        End Property

        Public ReadOnly Property PodNumerNIP As NumerNIP
            Get
                Return New NumerNIP With {.NIPKraj = PodNipKraj}
            End Get
        End Property

        Public ReadOnly Property OdbNumerNIP As NumerNIP
            Get
                Return New NumerNIP With {.NIPKraj = OdbNipKraj}
            End Get
        End Property

        ''' <summary>The payer: its code, names, address and NIP are copied onto the document.</summary>
        Public Property Podmiot As IKontrahent
            Get
                Return _Podmiot
            End Get
            Set(value As IKontrahent)
                Dim _Kontrahent = CType(value, Kontrahent)
                _Podmiot = value
                Ustaw("TrN_PodmiotKod", _Kontrahent.Akronim)
                PodNazwa1 = _Kontrahent.Nazwa1
                PodNazwa2 = _Kontrahent.Nazwa2
                PodNazwa3 = _Kontrahent.Nazwa3
                PodAdres.Kopiuj_Z(_Kontrahent.Adres)
                Ustaw("TrN_PodNip", _Kontrahent.Nip)
                PodNipKraj = _Kontrahent.NipKraj
            End Set
        End Property

        ''' <summary>The recipient, copied onto the document the same way.</summary>
        Public Property Odbiorca As IKontrahent
            Get
                Return _Odbiorca
            End Get
            Set(value As IKontrahent)
                Dim _Kontrahent = CType(value, Kontrahent)
                _Odbiorca = value
                Ustaw("TrN_OdbiorcaKod", _Kontrahent.Akronim)
                OdbNazwa1 = _Kontrahent.Nazwa1
                OdbNazwa2 = _Kontrahent.Nazwa2
                OdbNazwa3 = _Kontrahent.Nazwa3
                OdbAdres.Kopiuj_Z(_Kontrahent.Adres)
                OdbNipE = _Kontrahent.Nip
                OdbNipKraj = _Kontrahent.NipKraj
            End Set
        End Property

        Public Property Waluta As Object
            Get
                Return _Waluta
            End Get
            Set(value As Object)
                _Waluta = value
                Ustaw("TrN_Waluta", CType(value, Rekord).Pobierz("WNa_Symbol"))
            End Set
        End Property

        Public Property FormaPlatnosci As Object
            Get
                Return _FormaPlatnosci
            End Get
            Set(value As Object)
                _FormaPlatnosci = value
                Ustaw("TrN_FormaPlatnosci", CType(value, Rekord).Pobierz("FPl_Nazwa"))
            End Set
        End Property

        Public ReadOnly Property Numerator As OP_KASBOLib.Numerator
            Get
                If _Numerator Is Nothing Then _Numerator = New OP_KASBOLib.Numerator(Me)
                Return _Numerator
            End Get
        End Property

        Public ReadOnly Property Elementy As Kolekcja
            Get
                Return Podkolekcja("Elementy", "Element", GetType(ElementHaMag))
            End Get
        End Property

        Public ReadOnly Property Atrybuty As Kolekcja
            Get
                Return Podkolekcja("Atrybuty", "Atrybut", GetType(DokAtrybut))
            End Get
        End Property

        ''' <summary>A document needs a payer and a definition; its number comes from the definition's numbering at the first Save.</summary>
        Friend Overrides Sub Przed_Zapisem()
            If Pobierz("TrN_PodmiotKod") = "" Then Throw New InvalidOperationException("Dokument bez kontrahenta.")
            Dim Symbol = Pobierz("TrN_DDfSymbol")
            If Symbol = "" Then Throw New InvalidOperationException("Dokument bez definicji dokumentu.")
            If NumerPelny <> "" Then Return
            Dim Rok = Now.Year.ToString
            ' The number is the count of the company's saved documents with the same definition
            ' symbol and current year, plus one: with two such documents under FA, the next gets
            ' FA/3/ followed by the year. The ERP instead builds numbers from the numbering scheme
            ' set on the document definition.
            Dim Numer = Sekcja.Elements("DokumentHaMag").Where(Function(d) d.@TrN_DDfSymbol = Symbol AndAlso d.@TrN_Rok = Rok).Count + 1
            Ustaw("TrN_Rok", Rok)
            Ustaw("TrN_NumerPelny", Symbol & "/" & Numer & "/" & Rok)
        End Sub
    End Class

    Public Class ElementHaMag
        Inherits Rekord
        Private _Towar As CDNTwrb1.Towar

        Public Property Towar As CDNTwrb1.Towar
            Get
                Return _Towar
            End Get
            Set(value As CDNTwrb1.Towar)
                _Towar = value
                Ustaw("Twr_Kod", value.Kod)
                Ustaw("Twr_Nazwa", value.Nazwa)
            End Set
        End Property

        Public Property Ilosc As Double
            Get
                Return Liczba("Ilosc")
            End Get
            Set(value As Double)
                Ustaw("Ilosc", value)
            End Set
        End Property

        Public Property CenaT As Double
            Get
                Return Liczba("CenaT")
            End Get
            Set(value As Double)
                Ustaw("CenaT", value)
            End Set
        End Property

        Public Property CenaWWD As Double
            Get
                Return Liczba("CenaWWD")
            End Get
            Set(value As Double)
                Ustaw("CenaWWD", value)
            End Set
        End Property

        Public Property StawkaVAT As Double
            Get
                Return Liczba("StawkaVAT")
            End Get
            Set(value As Double)
                Ustaw("StawkaVAT", value)
            End Set
        End Property

        Public ReadOnly Property Atrybuty As Kolekcja
            Get
                Return Podkolekcja("Atrybuty", "Atrybut", GetType(DokAtrybut))
            End Get
        End Property
    End Class

End Namespace

Namespace CDNTwrb1

    Public Class Towary
        Inherits Kolekcja

        Friend Sub New(Sesja As AdoSession, Kontener As XElement)
            MyBase.New(Sesja, Kontener, "Towar", GetType(Towar))
        End Sub
    End Class

    Public Class Towar
        Inherits Rekord

        Public ReadOnly Property Kod As String
            Get
                Return Pobierz("Twr_Kod")
            End Get
        End Property

        Public ReadOnly Property Nazwa As String
            Get
                Return Pobierz("Twr_Nazwa")
            End Get
        End Property

        Public ReadOnly Property Stawka As Double
            Get
                Return Liczba("Twr_Stawka")
            End Get
        End Property
    End Class

End Namespace

Namespace OP_KASBOLib

    ''' <summary>A document's numbering: the definition whose symbol starts its number.</summary>
    Public Class Numerator
        Private ReadOnly _Dokument As Rekord
        Private _Definicja As Object

        Friend Sub New(Dokument As Rekord)
            _Dokument = Dokument
        End Sub

        Public Property DefinicjaDokumentu As Object
            Get
                Return _Definicja
            End Get
            Set(value As Object)
                _Definicja = value
                _Dokument.Ustaw("TrN_DDfSymbol", CType(value, Rekord).Pobierz("DDf_Symbol"))
            End Set
        End Property
    End Class

End Namespace
