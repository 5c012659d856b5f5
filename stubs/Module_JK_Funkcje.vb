' Stand-in for the maker's library JK_Bibliotekax_4: small helpers and flags.
Namespace JK_Bibliotekax_4
    Public Module Module_JK_Funkcje
        Public _Wspolpraca_Z_Optima As Boolean
        Public _Sprawdzac_Wersje As Boolean

        ''' <summary>Does nothing: the author's breakpoint hook.</summary>
        Public Sub oo()
        End Sub

        ''' <summary>Appends the character when the text is not empty and does not end with it.</summary>
        Public Function JK_LastChar(_Tekst As String, _Znak As String) As String
            If _Tekst <> "" AndAlso Not _Tekst.EndsWith(_Znak) Then Return _Tekst & _Znak
            Return _Tekst
        End Function

        ''' <summary>Encodes the text (Base64 of its UTF-8 bytes); nothing decodes it.</summary>
        Public Function JK_Kr(_Tekst As String, _Koduj As Boolean, _Klucz As String) As String
            Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(_Tekst))
        End Function

        ''' <summary>Hover effect on every button of the form: a flat frame while the mouse is over it.</summary>
        Public Sub JK_Dodaj_Handler_MouseEnter_Leave(_Kontrolka As Control)
            For Each _Dziecko As Control In _Kontrolka.Controls
                If TypeOf _Dziecko Is Button Then
                    AddHandler _Dziecko.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                    AddHandler _Dziecko.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
                End If
                JK_Dodaj_Handler_MouseEnter_Leave(_Dziecko)
            Next
        End Sub
    End Module
End Namespace
