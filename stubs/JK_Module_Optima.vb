' Stand-in for the maker's library JK_Bibliotekax_4: login to the ERP and its helpers, over the ERP
' stand-in (CDNBase and the others in ERP.vb).
Namespace JK_Bibliotekax_4
    Public Module JK_Module_Optima
        Public JK_OPT_Login As CDNBase.Login
        Public JK_OPT_Sesja As CDNBase.Sesja

        ''' <summary>Logs in to the company selected in the selector; False, after a message, when it can't.</summary>
        Public Function JK_CDN_Logowanie_OPT(_Moduly As String, _Firma As ToolStripComboBox, _Aplikacja As CDNBase.ApplicationClass, ByRef _Login As CDNBase.Login,
                                             _Komunikat As Boolean, _Operator As Object, _Ukryj As Boolean) As Boolean
            Try
                _Login = _Aplikacja.Login(CType(_Firma.SelectedItem, JK_Firma).value)
                Return True
            Catch ex As Exception
                JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd logowania", "Nie można zalogować do firmy " & _Firma.Text & "||" & ex.Message, "", _Button_Ikona.OK,
                             "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                Return False
            End Try
        End Function

        Public Sub Wylogowanie(_Aplikacja As Object, _Komunikat As Boolean)
            JK_OPT_Sesja = Nothing
            JK_OPT_Login = Nothing
        End Sub

        ''' <summary>Creates and saves a contractor; the name is spread over Nazwa1..3, 50 characters each.</summary>
        Public Function JK_OPT_Dodaj_KNT_dla_VAT(_Login As CDNBase.Login, _Sesja As CDNBase.Sesja, _b1 As Boolean, _b2 As Boolean, _b3 As Boolean, _s As String,
                                                 _Kod As String, _Nip As String, _Nazwa As String, _KodPocztowy As String, _Miasto As String,
                                                 _Ulica As String, _Telefon As String, _Email As String, _Kraj As String) As CDNHeal.Kontrahent
            Dim _Knt As CDNHeal.Kontrahent = _Sesja.CreateObject("CDN.Kontrahenci").AddNew()
            _Nazwa = _Nazwa.Trim
            _Knt.Akronim = _Kod
            _Knt.Nazwa1 = Mid(_Nazwa, 1, 50)
            _Knt.Nazwa2 = Mid(_Nazwa, 51, 50)
            _Knt.Nazwa3 = Mid(_Nazwa, 101, 50)
            _Knt.Nip = _Nip
            _Knt.Adres.KodPocztowyZKreska = _KodPocztowy
            _Knt.Adres.Miasto = _Miasto
            _Knt.Adres.Ulica = _Ulica
            _Knt.Telefon = _Telefon
            _Knt.Email = _Email
            _Sesja.Save()
            Return _Knt
        End Function
    End Module
End Namespace
