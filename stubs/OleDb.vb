' Stand-in for the OLE DB text driver (Microsoft.ACE.OLEDB.12.0, a Windows DLL; Mono's OleDb classes
' only throw). In the global namespace, so that VB finds these classes before System.Data.OleDb.
' Only what the drivers' import calls: Data Source = the folder, the file as the table with a header
' row, the delimiter from schema.ini, CharacterSet, and SELECT [TOP n] * FROM [file] [where ...].
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.FileIO

Public Class OleDbConnection
    Implements IDisposable
    Friend ReadOnly Folder As String
    Friend ReadOnly Kodowanie As Encoding = Encoding.Default

    Public Sub New(_ConnectionString As String)
        Folder = Regex.Match(_ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        Dim _Kod = Regex.Match(_ConnectionString, "CharacterSet=(\d+)", RegexOptions.IgnoreCase)
        If _Kod.Success Then Kodowanie = Encoding.GetEncoding(CInt(_Kod.Groups(1).Value))
    End Sub

    Public Sub Open()
        If Not Directory.Exists(Folder) Then Throw New DirectoryNotFoundException("Brak folderu: " & Folder)
    End Sub

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class OleDbCommand
    Implements IDisposable
    Friend ReadOnly Sql As String, Connection As OleDbConnection

    Public Sub New(_Sql As String, _Connection As OleDbConnection)
        Sql = _Sql
        Connection = _Connection
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class OleDbDataAdapter
    Implements IDisposable
    Private ReadOnly _Command As OleDbCommand

    Public Sub New(_Command As OleDbCommand)
        Me._Command = _Command
    End Sub

    ''' <summary>
    ''' Reads the file: header names with "." turned into "#"; a column whose values all parse as
    ''' whole numbers is Integer, as numbers Double, else String; the where clause is evaluated by
    ''' DataTable.Select.
    ''' </summary>
    Public Function Fill(_Tabela As DataTable) As Integer
        Dim _Sql = Regex.Match(_Command.Sql, "^\s*SELECT\s+(?:TOP\s+(\d+)\s+)?\*\s+FROM\s+\[([^\]]+)\]\s*(?:where\s+(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not _Sql.Success Then Throw New NotSupportedException("Nieobsługiwane zapytanie: " & _Command.Sql)
        Dim _Folder = _Command.Connection.Folder
        Dim _Plik = _Sql.Groups(2).Value
        Dim _Separator = ","
        Dim _Ini = Path.Combine(_Folder, "schema.ini")
        If File.Exists(_Ini) Then
            Dim _Format = Regex.Match(File.ReadAllText(_Ini), "\[" & Regex.Escape(_Plik) & "\][^\[]*?Format=Delimited\((.)\)", RegexOptions.IgnoreCase)
            If _Format.Success Then _Separator = _Format.Groups(1).Value
        End If

        Dim _Wiersze As New List(Of String())
        Using _Parser As New TextFieldParser(Path.Combine(_Folder, _Plik), _Command.Connection.Kodowanie) With {.Delimiters = {_Separator}}
            While Not _Parser.EndOfData
                _Wiersze.Add(_Parser.ReadFields())
            End While
        End Using

        Dim _Dane As New DataTable
        For i = 0 To _Wiersze(0).Length - 1
            Dim _Nr = i
            Dim _Wartosci = _Wiersze.Skip(1).Select(Function(w) If(_Nr < w.Length, w(_Nr).Trim, "")).Where(Function(w) w <> "").ToList()
            Dim _Typ = GetType(String)
            If _Wartosci.Count > 0 AndAlso _Wartosci.All(Function(w) Integer.TryParse(w, 0)) Then
                _Typ = GetType(Integer)
            ElseIf _Wartosci.Count > 0 AndAlso _Wartosci.All(Function(w) Double.TryParse(w, 0.0)) Then
                _Typ = GetType(Double)
            End If
            _Dane.Columns.Add(_Wiersze(0)(i).Trim.Replace(".", "#"), _Typ)
        Next
        For Each _Pola In _Wiersze.Skip(1)
            Dim _Wiersz = _Dane.NewRow()
            For i = 0 To Math.Min(_Pola.Length, _Dane.Columns.Count) - 1
                If _Pola(i).Trim <> "" Then _Wiersz(i) = _Pola(i).Trim
            Next
            _Dane.Rows.Add(_Wiersz)
        Next

        Dim _Wynik As IEnumerable(Of DataRow) = _Dane.Select(_Sql.Groups(3).Value)
        If _Sql.Groups(1).Success Then _Wynik = _Wynik.Take(CInt(_Sql.Groups(1).Value))
        If _Tabela.Columns.Count = 0 Then _Tabela.Merge(_Dane.Clone())
        For Each _Wiersz In _Wynik
            _Tabela.ImportRow(_Wiersz)
        Next
        Return _Wynik.Count()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
