' Stand-in for the ERP host's COM objects (CDNBase, CDNHeal, CDNHlmn, CDNTwrb1, OP_KASBOLib), which
' can't be had here. A company database is one DataSet file (written with its schema) in the folder
' of company databases; only the members that the project calls. A property maps to the column named
' by the table's prefix and the property's name (or its Kolumna attribute).
Imports System.Reflection

Namespace CDNBase

    Public Class ApplicationClass
        ''' <summary>Logs in to the company database in this file.</summary>
        Public Function Login(_Plik As String) As Login
            Return New Login(_Plik)
        End Function
    End Class

    Public Class Application
        Inherits ApplicationClass
    End Class

    Public Class Login
        Public ReadOnly Plik As String
        ''' <summary>The company database as saved.</summary>
        Public ReadOnly Dane As New DataSet

        Friend Sub New(_Plik As String)
            Plik = _Plik
            Dane.ReadXml(_Plik, XmlReadMode.ReadSchema)
        End Sub

        Public Function CreateSession() As Sesja
            Return New Sesja(Me)
        End Function
    End Class

    ''' <summary>What AddNew creates, and what Item fetches, is written to the database by Save.</summary>
    Public Class Sesja
        Friend ReadOnly Login As Login
        Friend ReadOnly Obiekty As New List(Of Rekord)

        Friend Sub New(_Login As Login)
            Login = _Login
        End Sub

        Public Function CreateObject(_ProgId As String) As Object
            Select Case _ProgId
                Case "CDN.Kontrahenci" : Return New Kolekcja(Of CDNHeal.Kontrahent)(Me)
                Case "CDN.DokumentyHaMag" : Return New Kolekcja(Of CDNHlmn.DokumentHaMag)(Me)
                Case "CDN.DefinicjeDokumentow" : Return New Kolekcja(Of CDNHlmn.DefinicjaDokumentu)(Me)
                Case "CDN.FormyPlatnosci" : Return New Kolekcja(Of OP_KASBOLib.FormaPlatnosciClass)(Me)
                Case "CDN.DefAtrybuty" : Return New Kolekcja(Of CDNTwrb1.DefAtrybutClass)(Me)
                Case "CDN.Towary" : Return New CDNTwrb1.Towary(Me)
                Case "CDN.Banki" : Return New Kolekcja(Of OP_KASBOLib.Bank)(Me)
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & _ProgId)
        End Function

        Public Sub Save()
            For Each _Obiekt In Obiekty.ToList()
                _Obiekt.Zapisz()
            Next
            Login.Dane.WriteXml(Login.Plik, XmlWriteMode.WriteSchema)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class Kolumna
        Inherits Attribute
        Public ReadOnly Nazwa As String
        Public Sub New(_Nazwa As String)
            Nazwa = _Nazwa
        End Sub
    End Class

    ''' <summary>One row of a company table.</summary>
    Public MustInherit Class Rekord
        Friend ReadOnly Tabela As String, Prefiks As String
        Friend Sesja As Sesja
        Friend Wiersz As DataRow
        Friend ReadOnly Podkolekcje As New List(Of KolekcjaBazowa)

        Protected Sub New(_Tabela As String, _Prefiks As String)
            Tabela = _Tabela
            Prefiks = _Prefiks
        End Sub

        Public Property ID As Integer

        Friend ReadOnly Property Dane As DataTable
            Get
                Return Sesja.Login.Dane.Tables(Tabela)
            End Get
        End Property

        Friend Sub Wczytaj(_Sesja As Sesja, _Wiersz As DataRow)
            Sesja = _Sesja
            Wiersz = _Wiersz
            Przepisz(Me, _Wiersz, False)
        End Sub

        ''' <summary>Copies the mapped properties of the object (and of its parts such as Adres) to the row, or back.</summary>
        Friend Sub Przepisz(_Obiekt As Object, _Wiersz As DataRow, _DoWiersza As Boolean)
            For Each p In _Obiekt.GetType().GetProperties()
                If p.PropertyType Is GetType(CDNHeal.Adres) Then
                    Przepisz(p.GetValue(_Obiekt), _Wiersz, _DoWiersza)
                    Continue For
                End If
                Dim _Kolumna = _Wiersz.Table.Columns(Prefiks & If(p.GetCustomAttribute(Of Kolumna)()?.Nazwa, p.Name))
                If _Kolumna Is Nothing OrElse Not p.CanRead Then Continue For
                If _DoWiersza Then
                    _Wiersz(_Kolumna) = If(p.GetValue(_Obiekt), DBNull.Value)
                ElseIf p.CanWrite AndAlso Not IsDBNull(_Wiersz(_Kolumna)) Then
                    p.SetValue(_Obiekt, Convert.ChangeType(_Wiersz(_Kolumna), p.PropertyType))
                End If
            Next
        End Sub

        ''' <summary>Writes the object, a new one with the next ID, then its sub-collections.</summary>
        Friend Overridable Sub Zapisz()
            If Wiersz Is Nothing Then
                Dim _Max = Dane.Compute("Max(" & Prefiks & "ID)", "")
                ID = If(IsDBNull(_Max), 0, CInt(_Max)) + 1
                Wiersz = Dane.NewRow()
                Dane.Rows.Add(Wiersz)
            End If
            Przepisz(Me, Wiersz, True)
            For Each _Kolekcja In Podkolekcje
                _Kolekcja.ZapiszElementy()
            Next
        End Sub
    End Class

    Public MustInherit Class KolekcjaBazowa
        Friend MustOverride Sub ZapiszElementy()
    End Class

    ''' <summary>
    ''' A table's objects, or a parent's sub-collection (its rows carry the parent's ID in the column
    ''' named by Klucz). Item throws when nothing matches the filter.
    ''' </summary>
    Public Class Kolekcja(Of T As {Rekord, New})
        Inherits KolekcjaBazowa
        Private ReadOnly _Sesja As Sesja
        Private ReadOnly _Rodzic As Rekord, _Klucz As String
        Private _Elementy As List(Of T)

        Public Sub New(_Sesja As Sesja)
            Me._Sesja = _Sesja
        End Sub

        Friend Sub New(_Rodzic As Rekord, _Klucz As String)
            Me._Rodzic = _Rodzic
            Me._Klucz = _Klucz
            _Rodzic.Podkolekcje.Add(Me)
        End Sub

        Private ReadOnly Property Sesja As Sesja
            Get
                Return If(_Sesja, _Rodzic.Sesja)
            End Get
        End Property

        ''' <summary>The parent's elements: the saved ones, then the new ones.</summary>
        Friend ReadOnly Property Elementy As List(Of T)
            Get
                If _Elementy Is Nothing Then
                    _Elementy = New List(Of T)
                    If _Rodzic.Wiersz IsNot Nothing Then
                        Dim _Wzor As New T
                        For Each _Wiersz In Sesja.Login.Dane.Tables(_Wzor.Tabela).Select(_Wzor.Prefiks & _Klucz & " = " & _Rodzic.ID)
                            Dim _Element As New T
                            _Element.Wczytaj(Sesja, _Wiersz)
                            _Elementy.Add(_Element)
                        Next
                    End If
                End If
                Return _Elementy
            End Get
        End Property

        Public Function Item(_Filtr As String) As T
            Dim _Wzor As New T
            Dim _Tabela = Sesja.Login.Dane.Tables(_Wzor.Tabela)
            If _Rodzic Is Nothing Then
                Dim _Wiersze = _Tabela.Select(_Filtr)
                If _Wiersze.Length = 0 Then Throw New KeyNotFoundException("Brak obiektu: " & _Filtr)
                _Wzor.Wczytaj(Sesja, _Wiersze(0))
                Sesja.Obiekty.Add(_Wzor)
                Return _Wzor
            End If
            Dim _Kopia = _Tabela.Clone()
            For Each _Element In Elementy
                Dim _Wiersz = _Kopia.NewRow()
                _Element.Przepisz(_Element, _Wiersz, True)
                _Kopia.Rows.Add(_Wiersz)
            Next
            Dim _Znalezione = _Kopia.Select(_Filtr)
            If _Znalezione.Length = 0 Then Throw New KeyNotFoundException("Brak obiektu: " & _Filtr)
            Return Elementy(_Kopia.Rows.IndexOf(_Znalezione(0)))
        End Function

        Public Function AddNew() As T
            Dim _Nowy As New T With {.Sesja = Sesja}
            If _Rodzic Is Nothing Then Sesja.Obiekty.Add(_Nowy) Else Elementy.Add(_Nowy)
            Return _Nowy
        End Function

        Friend Overrides Sub ZapiszElementy()
            If _Elementy Is Nothing Then Return
            For Each _Element In _Elementy
                GetType(T).GetProperty(_Klucz).SetValue(_Element, _Rodzic.ID)
                _Element.Zapisz()
            Next
        End Sub
    End Class

End Namespace

Namespace CDNHeal

    Public Class Kontrahent
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("Kontrahenci", "Knt_")
            SchematyPlatnosci = New CDNBase.Kolekcja(Of SchematPlatnosci)(Me, "PodmiotID")
            Atrybuty = New CDNBase.Kolekcja(Of CDNTwrb1.KntAtrybutClass)(Me, "PodmiotID")
        End Sub
        <CDNBase.Kolumna("Kod")> Public Property Akronim As String
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public ReadOnly Property Adres As New Adres
        Public Property Telefon As String
        Public Property Telefon2 As String
        Public Property Email As String
        Public Property RachunekNr As String
        Public Property Nip As String
        Public Property PodatekVAT As Integer
        Public Property Opis As String
        Public Property FPlID As Integer
        Public Property Pesel As String
        Public ReadOnly Property PodmiotTyp As Integer = 1
        Public ReadOnly Property NumerNIP As New NumerNIP
        Public ReadOnly Property SchematyPlatnosci As CDNBase.Kolekcja(Of SchematPlatnosci)
        Public ReadOnly Property Atrybuty As CDNBase.Kolekcja(Of CDNTwrb1.KntAtrybutClass)

        ''' <summary>The NIP as digits only; the same value as Nip.</summary>
        Public Property NipE As String
            Get
                Return Nip
            End Get
            Set(value As String)
                Nip = value
            End Set
        End Property
    End Class

    Public Class KontrahentClass
        Inherits Kontrahent
    End Class

    Public Class Adres
        Public Property Ulica As String
        Public Property KodPocztowyZKreska As String
        Public Property Miasto As String
        Public Property NrDomu As String
        Public Property NrLokalu As String
    End Class

    Public Class NumerNIP
        ''' <summary>1 when the Polish NIP's check digit is right, else 0.</summary>
        Public Function SprawdzNIP(_Kraj As String, _Nip As String) As Integer
            Dim _Wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            If _Nip.Length <> 10 OrElse Not _Nip.All(AddressOf Char.IsDigit) Then Return 0
            Dim _Suma = Enumerable.Range(0, 9).Sum(Function(i) _Wagi(i) * Val(_Nip(i)))
            Return If(_Suma Mod 11 = Val(_Nip(9)), 1, 0)
        End Function
    End Class

    Public Class SchematPlatnosci
        Inherits CDNBase.Rekord
        Private _Podmiot As Kontrahent
        Public Sub New()
            MyBase.New("SchematyPlatnosci", "SPL_")
        End Sub
        Public Property PodmiotID As Integer
        Public Property FPlID As Integer
        Public Property BNaID As Integer
        Public Property Lp As Integer
        Public Property Procent As Double
        Public Property IBAN As Integer
        Public Property RachunekNr As String
        Public Property Reszta As Integer

        Public WriteOnly Property Podmiot As Kontrahent
            Set(value As Kontrahent)
                _Podmiot = value
                PodmiotID = value.ID
            End Set
        End Property

        Public WriteOnly Property FormaPlatnosci As OP_KASBOLib.FormaPlatnosciClass
            Set(value As OP_KASBOLib.FormaPlatnosciClass)
                FPlID = value.ID
            End Set
        End Property

        Public WriteOnly Property Bank As OP_KASBOLib.Bank
            Set(value As OP_KASBOLib.Bank)
                BNaID = value.ID
            End Set
        End Property

        ''' <summary>Numbers the scheme by its place among the contractor's schemes.</summary>
        Public Sub NumerujZeroweLp()
            If Lp = 0 Then Lp = _Podmiot.SchematyPlatnosci.Elementy.IndexOf(Me) + 1
        End Sub
    End Class

End Namespace

Namespace CDNHlmn

    Public Class DefinicjaDokumentu
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("DokDefinicje", "DDf_")
        End Sub
        Public Property Symbol As String
    End Class

    ''' <summary>
    ''' A trade document. The first save gives it the next number of its definition in its year;
    ''' NumerNr set later renumbers it. NumerPelny is symbol/number/year.
    ''' </summary>
    Public Class DokumentHaMag
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("TraNag", "TrN_")
            Atrybuty = New CDNBase.Kolekcja(Of CDNTwrb1.DokAtrybutClass)(Me, "TrNID")
            Elementy = New CDNBase.Kolekcja(Of ElementHaMag)(Me, "TrNID")
        End Sub
        Public Property Rodzaj As Integer
        Public Property TypDokumentu As Integer
        Public Property Samofakturowanie As Integer
        Public Property PodmiotTyp As Integer
        Public Property PodID As Integer
        Public Property PodNipE As String
        Public Property OdbiorcaTyp As Integer
        Public Property OdbID As Integer
        Public Property OdbNipE As String
        Public Property NumerObcy As String
        Public Property DataDok As Date
        Public Property DataSprzedazy As Date
        Public Property DataWys As Date
        Public Property Termin As Date
        Public Property Uwagi As String
        Public Property FormaPlatnosci As OP_KASBOLib.FormaPlatnosciClass
        Public ReadOnly Property Numerator As New OP_KASBOLib.Numerator
        Public ReadOnly Property Atrybuty As CDNBase.Kolekcja(Of CDNTwrb1.DokAtrybutClass)
        Public ReadOnly Property Elementy As CDNBase.Kolekcja(Of ElementHaMag)

        Public WriteOnly Property Podmiot As CDNHeal.Kontrahent
            Set(value As CDNHeal.Kontrahent)
                PodID = value.ID
            End Set
        End Property

        Public WriteOnly Property Odbiorca As CDNHeal.Kontrahent
            Set(value As CDNHeal.Kontrahent)
                OdbID = value.ID
            End Set
        End Property

        Public ReadOnly Property FPlID As Integer
            Get
                Return If(FormaPlatnosci?.ID, 0)
            End Get
        End Property

        Public ReadOnly Property DDfID As Integer
            Get
                Return If(Numerator.DefinicjaDokumentu?.ID, 0)
            End Get
        End Property

        Public ReadOnly Property NumerNr As Integer
            Get
                Return Numerator.NumerNr
            End Get
        End Property

        Public ReadOnly Property NumerPelny As String
            Get
                Return Numerator.DefinicjaDokumentu?.Symbol & "/" & Numerator.NumerNr & "/" & DataDok.Year
            End Get
        End Property

        Public ReadOnly Property RazemNetto As Double
            Get
                Return Elementy.Elementy.Sum(Function(e) e.CenaT * e.IloscJM)
            End Get
        End Property

        Friend Overrides Sub Zapisz()
            If Numerator.DefinicjaDokumentu Is Nothing Then Throw New InvalidOperationException("Dokument nie ma definicji dokumentu.")
            If Numerator.NumerNr = 0 Then
                Dim _Max = Dane.Compute("Max(TrN_NumerNr)", "TrN_DDfID = " & DDfID & " and TrN_NumerPelny like '*/" & DataDok.Year & "'")
                Numerator.NumerNr = If(IsDBNull(_Max), 0, CInt(_Max)) + 1
            End If
            MyBase.Zapisz()
        End Sub
    End Class

    Public Class ElementHaMag
        Inherits CDNBase.Rekord
        Private _TowarKod As String
        Public Sub New()
            MyBase.New("TraElem", "TrE_")
        End Sub
        Public Property TrNID As Integer
        Public Property TwrID As Integer
        Public Property NazwaTowaru As String
        Public Property IloscJM As Double
        Public Property Cena0 As Double
        Public Property CenaT As Double

        ''' <summary>Throws when no product has this code.</summary>
        Public Property TowarKod As String
            Get
                Return _TowarKod
            End Get
            Set(value As String)
                Dim _Towary = Sesja.Login.Dane.Tables("Towary").Select("Twr_Kod = '" & value.Replace("'", "''") & "'")
                If _Towary.Length = 0 Then Throw New KeyNotFoundException("Brak towaru o kodzie: " & value)
                Dim _Towar As New CDNTwrb1.Towar
                _Towar.Wczytaj(Sesja, _Towary(0))
                Towar = _Towar
            End Set
        End Property

        Public WriteOnly Property Towar As CDNTwrb1.Towar
            Set(value As CDNTwrb1.Towar)
                TwrID = value.ID
                _TowarKod = value.Kod
                NazwaTowaru = value.Nazwa
            End Set
        End Property

        Public Sub UstawNazweTowaru(_Nazwa As String)
            NazwaTowaru = _Nazwa
        End Sub
    End Class

End Namespace

Namespace CDNTwrb1

    Public Class Towar
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("Towary", "Twr_")
        End Sub
        Public Property Kod As String
        Public Property Nazwa As String
        Public Property Produkt As Integer
        Public Property Typ As Integer
        Public Property NumerKat As String
        Public Property Opis As String
        Public Property EAN As String
        Public Property Stawka As Double
        Public Property StawkaZak As Double
        Public Property Flaga As Integer
        Public Property FlagaZak As Integer
        Public Property JM As String
    End Class

    Public Class Towary
        Inherits CDNBase.Kolekcja(Of Towar)
        Public Sub New(_Sesja As CDNBase.Sesja)
            MyBase.New(_Sesja)
        End Sub
    End Class

    Public Class DefAtrybutClass
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("DefAtrybuty", "DeA_")
        End Sub
        Public Property Kod As String
        Public Property Nazwa As String
        Public Property Typ As Integer
        Public Property Format As Integer
    End Class

    Public Class DokAtrybutClass
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("DokAtrybuty", "DAt_")
        End Sub
        Public Property TrNID As Integer
        Public Property DeAID As Integer
        Public Property Wartosc As String
    End Class

    Public Class KntAtrybutClass
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("KntAtrybuty", "KnA_")
        End Sub
        Public Property PodmiotID As Integer
        Public Property DeAID As Integer
        Public Property Wartosc As String
    End Class

End Namespace

Namespace OP_KASBOLib

    Public Class Numerator
        Public Property DefinicjaDokumentu As CDNHlmn.DefinicjaDokumentu
        Public Property NumerNr As Integer
    End Class

    Public Class FormaPlatnosciClass
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("FormyPlatnosci", "FPl_")
        End Sub
        Public Property CzyGotowkaOdroczona As Integer
    End Class

    Public Class Bank
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("Banki", "BNa_")
        End Sub
    End Class

End Namespace
