' Stand-in for the maker's library JK_Bibliotekax_4: the connection fields and table queries, here
' over the company database of the ERP stand-in that the user is logged in to.
Imports System.Data.SqlClient

Namespace JK_Bibliotekax_4
    Public Module Module_JK_Tabele
        ''' <summary>The folder of company databases.</summary>
        Public _Serwer As String = ""
        Public _Serwer_Integrated_Security As Boolean
        Public _Serwer_User As String = ""
        Public _Serwer_Haslo As String = ""
        Public Connection_Baza As SqlConnection
        Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand

        ''' <summary>The rows of the logged-in company's table (schema prefix such as "cdn." left out) that match the filter.</summary>
        Public Function Tabela_Select(_Kolumny As String, _Tabela As String, _Warunek As String, _Sortowanie As String, _Komunikat As Boolean, _Limit As Integer) As DataTable
            Dim _Dane = JK_Module_Optima.JK_OPT_Login.Dane.Tables(_Tabela.Split("."c).Last())
            Dim _Widok As New DataView(_Dane, _Warunek, _Sortowanie, DataViewRowState.CurrentRows)
            Return _Widok.ToTable(False, _Kolumny.Split(","c).Select(Function(k) k.Trim).ToArray())
        End Function

        ''' <summary>Reached only under a licence above 1, which the demo never has.</summary>
        Public Sub Tabeal_STAT()
        End Sub

        ''' <summary>Reached only under a licence above 1, which the demo never has.</summary>
        Public Sub Tabeal_Komunikaty(_Filtr As String)
        End Sub
    End Module
End Namespace
