' STAND-IN for the ERP's COM API (namespace CDNHeal: customers, addresses, attributes): not the ERP.
Imports CDNBase

Namespace CDNHeal

    Public Interface IKontrahent
        Property Akronim As String
        Property Nazwa1 As String
        Property Export As Integer
    End Interface

    Public Class Kontrahent
        Inherits Rekord
        Implements IKontrahent

        Public Property Akronim As String Implements IKontrahent.Akronim
            Get
                Return Pobierz("Knt_Kod")
            End Get
            Set(value As String)
                Ustaw("Knt_Kod", value)
            End Set
        End Property

        Public Property Nazwa1 As String Implements IKontrahent.Nazwa1
            Get
                Return Pobierz("Knt_Nazwa1")
            End Get
            Set(value As String)
                Ustaw("Knt_Nazwa1", value)
            End Set
        End Property

        Public Property Nazwa2 As String
            Get
                Return Pobierz("Knt_Nazwa2")
            End Get
            Set(value As String)
                Ustaw("Knt_Nazwa2", value)
            End Set
        End Property

        Public Property Nazwa3 As String
            Get
                Return Pobierz("Knt_Nazwa3")
            End Get
            Set(value As String)
                Ustaw("Knt_Nazwa3", value)
            End Set
        End Property

        Public Property Nip As String
            Get
                Return Pobierz("Knt_Nip")
            End Get
            Set(value As String)
                Ustaw("Knt_Nip", value)
            End Set
        End Property

        Public Property NipKraj As String
            Get
                Return Pobierz("Knt_NipKraj")
            End Get
            Set(value As String)
                Ustaw("Knt_NipKraj", value)
            End Set
        End Property

        Public Property Export As Integer Implements IKontrahent.Export
            Get
                Return CInt(Liczba("Knt_Export"))
            End Get
            Set(value As Integer)
                Ustaw("Knt_Export", value)
            End Set
        End Property

        Public Property Email As String
            Get
                Return Pobierz("Knt_Email")
            End Get
            Set(value As String)
                Ustaw("Knt_Email", value)
            End Set
        End Property

        Public Property Telefon As String
            Get
                Return Pobierz("Knt_Telefon")
            End Get
            Set(value As String)
                Ustaw("Knt_Telefon", value)
            End Set
        End Property

        Public ReadOnly Property Adres As Adres
            Get
                Return New Adres(Me, "Knt_")
            End Get
        End Property

        Friend Overrides Sub Przed_Zapisem()
            If Akronim.Trim = "" Then Throw New InvalidOperationException("Kontrahent bez kodu.")
            If Sekcja.Elements("Kontrahent").Any(Function(k) k IsNot Dane AndAlso String.Equals(k.@Knt_Kod, Akronim, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Kontrahent o kodzie " & Akronim & " już istnieje.")
            End If
        End Sub
    End Class

    ''' <summary>An address kept in the fields of its owner under a prefix (Knt_, TrN_Pod, TrN_Odb).</summary>
    Public Class Adres
        Private ReadOnly _Wlasciciel As Rekord
        Private ReadOnly _Przedrostek As String

        Friend Sub New(Wlasciciel As Rekord, Przedrostek As String)
            _Wlasciciel = Wlasciciel
            _Przedrostek = Przedrostek
        End Sub

        ''' <summary>
        ''' The stub keeps only street, city, postal code and country, whereas the ERP's address
        ''' also holds further parts such as the house and flat numbers.
        ''' </summary>
        Public Property Ulica As String
            Get
                Return _Wlasciciel.Pobierz(_Przedrostek & "Ulica")
            End Get
            Set(value As String)
                _Wlasciciel.Ustaw(_Przedrostek & "Ulica", value)
            End Set
        End Property

        Public Property Miasto As String
            Get
                Return _Wlasciciel.Pobierz(_Przedrostek & "Miasto")
            End Get
            Set(value As String)
                _Wlasciciel.Ustaw(_Przedrostek & "Miasto", value)
            End Set
        End Property

        Public Property KodPocztowy As String
            Get
                Return _Wlasciciel.Pobierz(_Przedrostek & "KodPocztowy")
            End Get
            Set(value As String)
                _Wlasciciel.Ustaw(_Przedrostek & "KodPocztowy", value)
            End Set
        End Property

        Public Property Kraj As String
            Get
                Return _Wlasciciel.Pobierz(_Przedrostek & "Kraj")
            End Get
            Set(value As String)
                _Wlasciciel.Ustaw(_Przedrostek & "Kraj", value)
            End Set
        End Property

        Friend Sub Kopiuj_Z(Zrodlo As Adres)
            Ulica = Zrodlo.Ulica
            Miasto = Zrodlo.Miasto
            KodPocztowy = Zrodlo.KodPocztowy
            Kraj = Zrodlo.Kraj
        End Sub
    End Class

    ''' <summary>A NIP's country as the document holds it.</summary>
    Public Class NumerNIP
        Public NIPKraj As String
    End Class

    ''' <summary>An attribute of a document or of an item: a code and a value.</summary>
    Public Class DokAtrybut
        Inherits Rekord

        Public Property Kod As String
            Get
                Return Pobierz("Kod")
            End Get
            Set(value As String)
                Ustaw("Kod", value)
            End Set
        End Property

        Public Property Wartosc As String
            Get
                Return Pobierz("Wartosc")
            End Get
            Set(value As String)
                Ustaw("Wartosc", value)
            End Set
        End Property
    End Class

End Namespace
