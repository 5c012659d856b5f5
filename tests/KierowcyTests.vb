''' <summary>
''' Tests the import of a drivers' file: a delimited text whose rows become contractors with
''' attributes. Plik writes the file with the car-number column named as given. Button1 loads into
''' _DataTable the rows whose car number lies in the two numeric boxes' range or in TextBox1's list.
''' Zapisz saves them to ALFA_Demo as contractors coded by car number and NIP.
''' </summary>
Public Class KierowcyTests
    Inherits Pomocnik

    ''' <summary>
    ''' 32 names in all; Plik puts the first 28 before the VAT column and the last 4 after it.
    ''' </summary>
    Private Shared ReadOnly Atrybuty As String() = {
        "Kierowca firma Nazwa", "Kierowca firma Adres", "Kierowca firma Kod Pocztowy", "Kierowca firma Miasto", "Kierowca firma telefon",
        "Kierowca firma e-mail", "Kierowca licencja", "Kierowca licencja wydana przez", "Kierowca licencja ważna do",
        "Kierowca o. lekarskie ważne do", "Kierowca o. psychologiczne ważne do", "Wóz firma Nazwa", "Wóz firma Adres",
        "Wóz firma Kod Pocztowy", "Wóz firma Miasto", "Wóz firma Nip", "Wóz firma telefon", "Wóz firma e-mail", "Wóz licencja",
        "Wóz licencja wydana przez", "Wóz licencja ważna do", "Wóz badanie tech ważne do", "Kierowca Uwagi", "Kierowca Data przyjęcia",
        "Kierowca Data rozwiązania umowy", "Kierowca A", "Kierowca B", "Kierowca C", "Wóz Uwagi", "Wóz A", "Wóz B", "Wóz C"}

    ''' <summary>The drivers' file: Woz first, 51 columns, the VAT flag in column 47.</summary>
    Private Function Plik(_Woz As String, ParamArray _Wiersze As String()()) As String
        ' 18 fixed columns + 28 attributes + VAT + 4 attributes make 51, so VAT lands at index 46.
        Dim _Naglowek = {_Woz, "Imię", "Nazwisko", "Nr boczny", "Telefon", "Telefon2", "Ulica", "Kod", "Miasto", "Marka", "Nr rej.", "Kolor",
                         "Rok prod", "NIP", "Id xFirma", "Flota", "E-mail", "Opis"}.Concat(Atrybuty.Take(28)).Concat({"VAT"}).Concat(Atrybuty.Skip(28))
        ' A short row is padded from its own length up to 51: index 46 gets 1 and every other
        ' index gets A plus the index. A 4-field row therefore has A13 in the NIP column, index
        ' 13.
        Dim _Linie = {String.Join(";", _Naglowek)}.Concat(_Wiersze.Select(
            Function(w) String.Join(";", w.Concat(Enumerable.Range(w.Length, 51 - w.Length).Select(Function(i) If(i = 46, "1", "A" & i))))))
        Dim _Sciezka = Path.Combine(Folder, "kierowcy.csv")
        File.WriteAllLines(_Sciezka, _Linie)
        Return _Sciezka
    End Function

    Private Shared ReadOnly Kowalski As String() = {"1", "Jan", "Kowalski", "B12", "600100200", "", "Polna 1", "00-001", "Warszawa", "Skoda", "WX1234", "biały", "2020", "526-000-12-46", "85010112345"}
    ''' <summary>
    ''' Same shape as Kowalski but with a NIP that saving refuses.
    ''' </summary>
    Private Shared ReadOnly BlednyNip As String() = {"2", "Anna", "Nowak", "B13", "600100201", "", "Leśna 2", "00-002", "Warszawa", "Kia", "WX5678", "czarny", "2021", "1234567890", "90020254321"}

    <Fact>
    Public Sub Kierowcy_WczytaneWZakresieILiscieZapisaneJakoKontrahenci()
        ' Rows for cars 1, 2, 5 and 7; the range 1 to 2 takes the first two.
        Dim _Plik = Plik("Woz", Kowalski, BlednyNip, {"5", "Ewa", "Poza", "B15"}, {"7", "Piotr", "Lista", "B17"})
        Forma.NumericUpDown1.Value = 1
        Forma.NumericUpDown2.Value = 2
        Assert.Empty(JakUzytkownik(Sub() Forma.Button1.PerformClick(), _Plik))
        Assert.Equal(2, _DataTable.Rows.Count)                   ' an empty "Lista wozów" adds nothing

        Forma.TextBox1.Text = "2, 7"                            ' car 7 comes in by the list alone, after ", "
        Assert.Empty(JakUzytkownik(Sub() Forma.Button1.PerformClick(), _Plik))
        ' Car 2 is in both the range and the list, yet it is loaded once.
        Assert.Equal({1, 2, 7}, _DataTable.Rows.Cast(Of DataRow).Select(Function(w) CInt(w("Woz"))))
        Forma.Button_Zapisz.PerformClick()

        ' Each code is the car number padded to four digits, a dash and the NIP as written. A
        ' refused NIP keeps its code but leaves Knt_Nip empty.
        Assert.Equal({"!NIEOKREŚLONY!", "0001-526-000-12-46", "0002-1234567890", "0007-A13"}, Wiersze("Kontrahenci").Select(Function(w) w("Knt_Kod").ToString))
        Dim _Kowalski = Wiersze("Kontrahenci", "Knt_Kod = '0001-526-000-12-46'").Single()
        Assert.Equal("Jan Kowalski", _Kowalski("Knt_Nazwa1"))
        Assert.Equal("Polna 1", _Kowalski("Knt_Ulica"))
        ' The NIP is stored without dashes, and VAT 1 comes from the padded VAT column.
        Assert.Equal("5260001246", _Kowalski("Knt_Nip"))
        Assert.Equal("85010112345", _Kowalski("Knt_Pesel"))
        Assert.Equal(1, _Kowalski("Knt_PodatekVAT"))
        Assert.Equal(1, _Kowalski("Knt_FPlID"))                  ' "przelew"
        Assert.True(IsDBNull(Wiersze("Kontrahenci", "Knt_Kod = '0002-1234567890'").Single()("Knt_Nip")))
        Assert.Contains("Błąd importu NIP-u: 1234567890", Status.Text)

        Dim _Atrybuty = Wiersze("KntAtrybuty", "KnA_PodmiotID = " & _Kowalski("Knt_ID"))
        ' Each driver gets the 32 listed attributes and 8 others, Nr rej. among them.
        Assert.Equal(40, _Atrybuty.Length)
        Dim _NrRej = Wiersze("DefAtrybuty", "DeA_Kod = 'Nr rej.'").Single()("DeA_ID")
        Assert.Equal("WX1234", _Atrybuty.Single(Function(a) a("KnA_DeAID").Equals(_NrRej))("KnA_Wartosc"))

        ' Saving again updates the same contractors in place: no new rows and still 40 attributes.
        Forma.Button_Zapisz.Enabled = True
        Forma.Button_Zapisz.PerformClick()
        Assert.Equal(4, Wiersze("Kontrahenci").Length)
        Assert.Equal(40, Wiersze("KntAtrybuty", "KnA_PodmiotID = " & _Kowalski("Knt_ID")).Length)
        Assert.Contains("Zaktualizowano dane kontrahenta: 0001-526-000-12-46", Status.Text)

        Using New FileStream(Path.Combine(Folder, "Firmy", "ALFA_Demo.xml"), FileMode.Open, FileAccess.Read, FileShare.Read)
            Forma.Button_Zapisz.Enabled = True                  ' the database is held by another program: each save fails
            Forma.Button_Zapisz.PerformClick()
        End Using
        ' The last row's failed save is reported and the end message follows it, so one failure
        ' does not stop the import.
        Assert.Contains("Błąd aktualizacji kontrahenta: 0007-A13", Status.Text)
        Assert.Contains("Zakończono import pliku.", Status.Text.Substring(Status.Text.LastIndexOf("0007-A13")))
    End Sub

    <Fact>
    Public Sub Kierowcy_PlikBezKolumnyWozToBlad()
        ' A first column named Nr instead of Woz gives one message titled Błąd and loads no rows.
        Dim _Komunikaty = JakUzytkownik(Sub() Forma.Button1.PerformClick(), Plik("Nr", Kowalski))
        Assert.StartsWith("Błąd|", Assert.Single(_Komunikaty))
        Assert.Equal(0, _DataTable.Rows.Count)
    End Sub
End Class
