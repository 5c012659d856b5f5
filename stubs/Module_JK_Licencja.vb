' Stand-in for the maker's licence check (JK_Bibliotekax_4): it always answers the demo. No key, no
' setting and nothing else lifts it.
Namespace JK_Bibliotekax_4
    Public Module Module_JK_Licencja
        Public ReadOnly _Czy_Wersja_Demo As Boolean = True
        Public ReadOnly _Licencja_Wersja As String = "DEMO"
        Public ReadOnly _Licencja_WersjaNr As Integer = 0
    End Module
End Namespace
