' Stand-in for the maker's library JK_Bibliotekax_4: settings in the registry (under Mono kept in
' ~/.mono/registry), the additional parameters, the folder of company databases and the company
' list.
Imports Microsoft.Win32

Namespace JK_Bibliotekax_4

    Public Module JK_Rejestry

        ''' <summary>HKCU\Software\JK\Wspolne is shared by the maker's programs; the program's own key is named after it.</summary>
        Private Function Klucz(_Wspolny As Boolean) As RegistryKey
            Dim _Program = Reflection.Assembly.GetEntryAssembly()?.GetName().Name
            Return Registry.CurrentUser.CreateSubKey("Software\JK\" & If(_Wspolny, "Wspolne", If(_Program, "JK")))
        End Function

        Public Function Rejestr_Zapisz(_Nazwa As String, _Wartosc As Object, _Wspolny As Boolean) As Object
            Using _Klucz = Klucz(_Wspolny)
                _Klucz.SetValue(_Nazwa, _Wartosc & "")
            End Using
            Return _Wartosc
        End Function

        Public Function Rejestr_Odczytaj(_Nazwa As String, _Wspolny As Boolean) As String
            Using _Klucz = Klucz(_Wspolny)
                Return _Klucz.GetValue(_Nazwa, "") & ""
            End Using
        End Function

        Public Function Rejestr_Czy_jest(_Nazwa As String, _Wspolny As Boolean) As Boolean
            Using _Klucz = Klucz(_Wspolny)
                Return _Klucz.GetValue(_Nazwa) IsNot Nothing
            End Using
        End Function

        Public Function Rejestr_Odczytaj_DopiszJakNieMa(_Nazwa As String, _Domyslna As String) As String
            If Not Rejestr_Czy_jest(_Nazwa, False) Then Rejestr_Zapisz(_Nazwa, _Domyslna, False)
            Return Rejestr_Odczytaj(_Nazwa, False)
        End Function

        ''' <summary>
        ''' The folder of company databases: the setting "Serwer" of the program's key, else the Firmy
        ''' folder beside the program. Tag is False, after a message, when it holds no company.
        ''' </summary>
        Public Sub Ustal_Connection(_Form As Form, _Komunikat As Boolean, _Moduly As String, _Optima As Boolean)
            _Serwer = If(Rejestr_Czy_jest("Serwer", False), Rejestr_Odczytaj("Serwer", False), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmy"))
            _Form.Tag = Directory.Exists(_Serwer) AndAlso Directory.GetFiles(_Serwer, "*.xml").Length > 0
            If Not _Form.Tag Then
                JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Brak połączenia", "Brak baz firm w folderze:|" & _Serwer, "", _Button_Ikona.OK,
                             "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End If
        End Sub

        ''' <summary>One item per company database in the folder; the first is selected.</summary>
        Public Sub JK_OPT_Wielofirmowosc(_Form As Form_Pusta, _Optima As Boolean)
            _Form.TSCB_Wielofirmowosc.Items.Clear()
            For Each _Plik In Directory.GetFiles(_Serwer, "*.xml").OrderBy(Function(p) p)
                _Form.TSCB_Wielofirmowosc.Items.Add(New JK_Firma With {.Text = Path.GetFileNameWithoutExtension(_Plik), .value = _Plik})
            Next
            If _Form.TSCB_Wielofirmowosc.Items.Count > 0 Then _Form.TSCB_Wielofirmowosc.SelectedIndex = 0
        End Sub

    End Module

    Public Class JK_Firma
        Public Text As String
        Public value As String
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>The program's additional parameters, edited in the options panel of Form_Pusta.</summary>
    Public Module MyApp_Par_Dodatkowe
        Public ReadOnly Nazwy As New List(Of String)

        Public Sub AddNew(_Nazwa As String, _Domyslna As String)
            If Not Nazwy.Contains(_Nazwa) Then Nazwy.Add(_Nazwa)
            Rejestr_Odczytaj_DopiszJakNieMa(_Nazwa, _Domyslna)
        End Sub
    End Module

End Namespace
