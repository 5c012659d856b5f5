''' <summary>
''' Drives the HA document import through the main window. Each test either parses an XML string
''' with W400PL and inspects JK_Dokument, or goes on to save it and reads the company database file
''' back with Wiersze. Saving happens through Importuj, or through the Zapisz button after a Wczytaj
''' button. Pomocnik gives every test a fresh copy of the sample companies and a demo counter at 0,
''' and JakUzytkownik answers the dialogs and returns their messages. The order in a test is: load,
''' change options or company if needed, save, then read back.
''' </summary>
Public Class DokumentyTests
    Inherits Pomocnik

    <Fact>
    Public Sub Start_OknoZFirmamiIParametrami()
        ' The title carries the licence text, which the licence module always sets to DEMO. The
        ' two companies are the sample databases copied into the Firmy folder, and the first is
        ' selected.
        Assert.Equal("Import HA z XML [DEMO ver.1.0.0.0]", Forma.Text)
        Assert.Equal({"ALFA_Demo", "DELTA_Demo"}, Forma.TSCB_Wielofirmowosc.Items.Cast(Of Object).Select(Function(f) f.ToString))
        Assert.Equal("ALFA_Demo", Forma.TSCB_Wielofirmowosc.Text)
        ' Both are read at start; later tests expect SZT for a line with an empty unit and przelew
        ' as the payment form.
        Assert.Equal("SZT", Domyslna_JM)
        Assert.Equal("przelew", _FplNazwa)
    End Sub

    <Fact>
    Public Sub PlikXml_CzytaNaglowekKontrahentowIPozycje()
        ' Umowa and Konto fill optional header fields; the dates are the fixed 15, 14 and 29 March
        ' of Dokument's XML.
        Forma.W400PL(Dokument("45/a/b/FVT", _Umowa:="UM/7", _Konto:="61109010140000071219812874"))

        Dim _Naglowek = JK_Dokument.Naglowek
        Assert.Equal("302", _Naglowek.TYP_DOKUMENTU)
        Assert.Equal("45/a/b/FVT", _Naglowek.NUMER_PELNY)
        Assert.Equal(New Date(2026, 3, 15), _Naglowek.DATA_DOKUMENTU)
        Assert.Equal(New Date(2026, 3, 14), _Naglowek.DATA_OPERACJI)
        Assert.Equal(New Date(2026, 3, 29), _Naglowek.Termin)
        Assert.Equal("UM/7", _Naglowek.Umowa_Zamowienie)
        ' 29.70 in the XML, compared to 6 decimal places because the value is a Double.
        Assert.Equal(29.7, _Naglowek.RazemBrutto, 6)
        Assert.Equal("KNT1", _Naglowek.PLATNIK.Kod)
        Assert.Equal("Hurtownia KNT1", _Naglowek.PLATNIK.Nazwa1)
        Assert.Equal("00-950", _Naglowek.PLATNIK.Adres.KodPocztowy)
        Assert.Equal("61109010140000071219812874", _Naglowek.PLATNIK.Adres.KontoBankowe)
        Assert.Equal("Kraków", _Naglowek.ODBIORCA.Adres.Miasto)

        Dim _Pozycje = JK_Dokument.Pozycje
        ' The two POZYCJA elements stay in file order: TWR1 at 2.5 × 4.00 and TWR2 at 3 × 5.
        Assert.Equal(2, _Pozycje.Length)
        Assert.Equal("TWR1", _Pozycje(0).KodTowaru)
        Assert.Equal(2.5, _Pozycje(0).Ilosc, 6)
        Assert.Equal(23.0, _Pozycje(0).StawkaVAT, 6)
        Assert.Equal("SZT", _Pozycje(0).JM)      ' mapped by "PCE^SZT", case ignored
        Assert.Equal(5.0, _Pozycje(1).Cena, 6)
        Assert.Equal("SZT", _Pozycje(1).JM)      ' empty unit: the default
    End Sub

    <Fact>
    Public Sub PlikXml_BledyStrukturyIDanychSaZglaszane()
        ' An unclosed document gives exactly one message, titled as a structure error, and the
        ' header keeps no number.
        Dim _Komunikaty = JakUzytkownik(Sub() Forma.W400PL("<DOKUMENTY><DOKUMENT>"))
        Assert.StartsWith("Błąd struktury XML|", Assert.Single(_Komunikaty))
        Assert.Null(JK_Dokument.Naglowek.NUMER_PELNY)

        ' Well-formed XML with an unparsable date fails later, at decoding, under its own title;
        ' the header is still left without a number.
        _Komunikaty = JakUzytkownik(Sub() Forma.W400PL(Dokument("T1/5", _Data:="nie-data")))
        Assert.StartsWith("Błąd dekodowania danych pliku XML|", Assert.Single(_Komunikaty))
        Assert.Null(JK_Dokument.Naglowek.NUMER_PELNY)
    End Sub

    <Fact>
    Public Sub WskazPlik_RozpocznijImport_ZapisujeDokumentKontrahentowITowary()
        ' A real file is needed because Wczytaj opens a file dialog, into which JakUzytkownik
        ' types this path before pressing Open.
        Dim _Plik = Path.Combine(Folder, "faktura.xml")
        File.WriteAllText(_Plik, Dokument("45/a/b/FVT", _Umowa:="UM/7"))

        ' Loading shows no message and enables Zapisz; saving is a separate click.
        Assert.Empty(JakUzytkownik(Sub() Forma.Button_Wczytaj.PerformClick(), _Plik))
        Assert.True(Forma.Button_Zapisz.Enabled)
        Forma.Button_Zapisz.PerformClick()

        Dim _Dok = Assert.Single(Wiersze("TraNag"))
        ' The stored number is rebuilt from the foreign one: symbol FVT and number 45 from
        ' "45/a/b/FVT", then 2026. The foreign number itself is kept in TrN_NumerObcy.
        Assert.Equal("FVT/45/2026", _Dok("TrN_NumerPelny"))
        Assert.Equal("45/a/b/FVT", _Dok("TrN_NumerObcy"))
        ' RAZEM_NETTO 25.00; the lines agree, since 2.5 × 4.00 + 3 × 5 = 25.
        Assert.Equal(25.0, CDbl(_Dok("TrN_RazemNetto")), 6)
        Assert.Equal(New Date(2026, 3, 29), _Dok("TrN_Termin"))
        Assert.Equal("[Umowa_Zamowienie]: UM/7", _Dok("TrN_Uwagi"))
        ' Payer and receiver become contractors found by code and are linked by ID: TrN_PodID to
        ' KNT1 and TrN_OdbID to ODB1.
        Dim _Platnik = Assert.Single(Wiersze("Kontrahenci", "Knt_Kod = 'KNT1'"))
        Assert.Equal(_Platnik("Knt_ID"), _Dok("TrN_PodID"))
        Assert.Equal("Hurtownia KNT1", _Platnik("Knt_Nazwa1"))
        Assert.Equal("Warszawa", _Platnik("Knt_Miasto"))
        Assert.Equal(Wiersze("Kontrahenci", "Knt_Kod = 'ODB1'").Single()("Knt_ID"), _Dok("TrN_OdbID"))

        ' TWR1 did not exist, so it is added with its line's rate 23 and the mapped unit SZT.
        Dim _Towar = Assert.Single(Wiersze("Towary", "Twr_Kod = 'TWR1'"))
        Assert.Equal(23.0, CDbl(_Towar("Twr_Stawka")), 6)
        Assert.Equal("SZT", _Towar("Twr_JM"))
        Assert.Equal(2, Wiersze("TraElem", "TrE_TrNID = " & _Dok("TrN_ID")).Length)
        ' The contract number is also stored as a document attribute whose definition has the code
        ' Umowa_Zamowienie.
        Dim _Atrybut = Assert.Single(Wiersze("DokAtrybuty"))
        Assert.Equal("UM/7", _Atrybut("DAt_Wartosc"))
        Assert.Equal("Umowa_Zamowienie", Wiersze("DefAtrybuty", "DeA_ID = " & _Atrybut("DAt_DeAID")).Single()("DeA_Kod"))

        ' The status window reports the save in green and names the added item, and the text "#Z"
        ' must not appear in it.
        Assert.Contains("Zapisano dokument FVT/45/2026 wartość netto:25", Status.Text)
        Assert.Contains("Dodaję towar: TWR1", Status.Text)
        Status.Select(Status.Text.IndexOf("Zapisano dokument"), 10)
        Assert.Equal(Color.Green.ToArgb(), Status.SelectionColor.ToArgb())
        Assert.DoesNotContain("#Z", Status.Text)
        ' One saved document took the demo counter from 0 to 1.
        Assert.Equal("1", Rejestr_Odczytaj("HA_XML", True))
    End Sub

    <Fact>
    Public Sub WskazFolder_ImportujeKazdyPlikIUzywaIstniejacychKontrahentow()
        Dim _Pliki = Path.Combine(Folder, "pliki")
        Directory.CreateDirectory(_Pliki)
        File.WriteAllText(Path.Combine(_Pliki, "1.xml"), Dokument("a/b/17/TA"))
        File.WriteAllText(Path.Combine(_Pliki, "2.xml"), Dokument("T1/123"))
        ' The folder dialog is only confirmed with OK, so it imports the folder saved here, and
        ' that path must be saved back unchanged.
        Rejestr_Zapisz("Ostatnia ścieżka do plików", _Pliki, False)

        JakUzytkownik(Sub() Forma.Button_Wczytaj_Folder.PerformClick())
        Assert.Equal(_Pliki, Rejestr_Odczytaj("Ostatnia ścieżka do plików", False))
        Forma.Button_Zapisz.PerformClick()

        ' Both files are imported; the symbol is the last segment in "a/b/17/TA" but the first in
        ' "T1/123".
        Assert.Equal({"T1/123/2026", "TA/17/2026"}, Wiersze("TraNag").Select(Function(w) w("TrN_NumerPelny").ToString).OrderBy(Function(n) n))
        ' Both documents share KNT1, TWR1 and TWR2, so the second import reuses them rather than
        ' adding copies, while the lines add up to 2 × 2 = 4.
        Assert.Single(Wiersze("Kontrahenci", "Knt_Kod = 'KNT1'"))
        Assert.Single(Wiersze("Towary", "Twr_Kod = 'TWR2'"))
        Assert.Equal(4, Wiersze("TraElem").Length)
    End Sub

    <Fact>
    Public Sub Dokument301_DefinicjaWgFirmyIDuplikatPomijany()
        Forma.TSCB_Wielofirmowosc.SelectedIndex = 1      ' DELTA_Demo
        Importuj(Dokument("FZ/301/1", _Typ:=301))
        Importuj(Dokument("FZ/301/1", _Typ:=301))

        ' The second import of the same number is skipped. DELTA_Demo keeps one document, numbered
        ' under its own definition D1 and flagged for self-billing, and ALFA_Demo, the default of
        ' Wiersze, has none.
        Dim _Dok = Assert.Single(Wiersze("TraNag", "", "DELTA_Demo"))
        Assert.Equal("D1/1/2026", _Dok("TrN_NumerPelny"))
        Assert.Equal(1, _Dok("TrN_Samofakturowanie"))
        Assert.Empty(Wiersze("TraNag"))

        Forma.TSCB_Wielofirmowosc.SelectedIndex = 0
        ' Back in ALFA_Demo the same number is no duplicate, since each company has its own
        ' database, and it takes ALFA's definition T1.
        Importuj(Dokument("FZ/301/1", _Typ:=301))
        Assert.Equal("T1/1/2026", Assert.Single(Wiersze("TraNag"))("TrN_NumerPelny"))
    End Sub

    <Fact>
    Public Sub AktualizujKontrahenta_DaneISchematPlatnosciZBankiem()
        Importuj(Dokument("1/a/b/FVT"))
        Forma.CheckBox_Aktualizuj_KNT.Checked = True
        ' With Aktualizuj_KNT on, the second import renames the existing KNT1 and adds a payment
        ' scheme for the account it now carries.
        Importuj(Dokument("2/a/b/FVT", _Konto:="61109010140000071219812874").Replace("Hurtownia KNT1", "Hurtownia Nowa"))

        Dim _Platnik = Assert.Single(Wiersze("Kontrahenci", "Knt_Kod = 'KNT1'"))
        Assert.Equal("Hurtownia Nowa", _Platnik("Knt_Nazwa1"))
        Assert.Equal("5", _Platnik("Knt_NrDomu"))
        Dim _Schemat = Assert.Single(Wiersze("SchematyPlatnosci"))
        Assert.Equal(_Platnik("Knt_ID"), _Schemat("SPL_PodmiotID"))
        Assert.Equal("61109010140000071219812874", _Schemat("SPL_RachunekNr"))
        ' 10901014 is digits 3 to 10 of the account, and the single scheme covers 100 percent.
        Assert.Equal("10901014", Wiersze("Banki", "BNa_ID = " & _Schemat("SPL_BNaID")).Single()("BNa_Numer"))
        Assert.Equal(100.0, CDbl(_Schemat("SPL_Procent")), 6)

        ' A third import with the same account adds no second scheme.
        Importuj(Dokument("3/a/b/FVT", _Konto:="61109010140000071219812874"))
        Assert.Single(Wiersze("SchematyPlatnosci"))
    End Sub

    <Fact>
    Public Sub WersjaDemo_PrzenosiNajwyzej10Dokumentow()
        Dim _Pliki = Path.Combine(Folder, "pliki")
        Directory.CreateDirectory(_Pliki)
        ' Eleven files, one more than the demo moves.
        For i = 1 To 11
            File.WriteAllText(Path.Combine(_Pliki, i & ".xml"), Dokument("T1/" & i))
        Next
        Rejestr_Zapisz("Ostatnia ścieżka do plików", _Pliki, False)
        JakUzytkownik(Sub() Forma.Button_Wczytaj_Folder.PerformClick())
        Forma.Button_Zapisz.PerformClick()

        Assert.Equal(10, Wiersze("TraNag").Length)
        Assert.Contains("więcej nie przeniosę", Status.Text)

        ' Enabling and pressing Zapisz again on the same loaded files still adds nothing beyond
        ' 10.
        Forma.Button_Zapisz.Enabled = True
        Forma.Button_Zapisz.PerformClick()
        Assert.Equal(10, Wiersze("TraNag").Length)
    End Sub

    <Fact>
    Public Sub Numeracja_DefinicjaINumerWgSymbolu()
        Importuj(Dokument("T1/123"))
        Importuj(Dokument("a/b/17/TA"))
        Importuj(Dokument("45/a/b/FVT"))
        ' XYZ matches no numbering definition, so that document is not saved and the status names
        ' its number.
        Importuj(Dokument("9/a/b/XYZ"))
        Assert.Equal({"FVT/45/2026", "T1/123/2026", "TA/17/2026"}, Wiersze("TraNag").Select(Function(w) w("TrN_NumerPelny").ToString).OrderBy(Function(n) n))
        Assert.Contains("Nieznany symbol w numerze dokumentu: 9/a/b/XYZ", Status.Text)

        Forma.TSCB_Wielofirmowosc.SelectedIndex = 1      ' DELTA_Demo
        Importuj(Dokument("D1/123"))
        ' In DELTA_Demo the symbol D1 is known, and the number 123 is kept.
        Assert.Equal("D1/123/2026", Assert.Single(Wiersze("TraNag", "", "DELTA_Demo"))("TrN_NumerPelny"))
    End Sub

    <Fact>
    Public Sub BrakujacyKontrahent_NieokreslonyAlboNowy()
        ' With Nieokreslony chosen, the unknown payer NOWY and the unknown receiver ODB1 are not
        ' created. Both point at !NIEOKREŚLONY!, which stays the only contractor.
        Forma.RadioButton_Nieokreslony.Checked = True
        Importuj(Dokument("1/a/b/FVT", "NOWY"))
        Dim _Nieokreslony = Wiersze("Kontrahenci", "Knt_Kod = '!NIEOKREŚLONY!'").Single()("Knt_ID")
        Dim _Dok = Assert.Single(Wiersze("TraNag"))
        Assert.Equal(_Nieokreslony, _Dok("TrN_PodID"))
        Assert.Equal(_Nieokreslony, _Dok("TrN_OdbID"))
        Assert.Single(Wiersze("Kontrahenci"))

        ' Under the other choice the missing payer is created with its own code.
        Forma.RadioButton1.Checked = True
        Importuj(Dokument("2/a/b/FVT", "NOWY"))
        Assert.Single(Wiersze("Kontrahenci", "Knt_Kod = 'NOWY'"))
    End Sub

    <Fact>
    Public Sub Opcje_MapowanieJednostekDzialaPoPonownymStarcie()
        ' The options grid holds the unit mapping; the changed value is read back when Start
        ' builds a new window.
        Forma.TSB_Opcje.PerformClick()
        Dim _Siatka = Forma._Form_Opcje.Controls.OfType(Of DataGridView).Single()
        Dim _Wiersz = _Siatka.Rows.Cast(Of DataGridViewRow).Single(Function(w) w.Cells(0).Value.ToString.StartsWith("Mapowanie JM"))
        Dim _Stare = _Wiersz.Cells(1).Value
        _Wiersz.Cells(1).Value = "PCE^KPL"
        Try
            Start()
            Forma.W400PL(Dokument("T1/1"))
            Assert.Equal("KPL", JK_Dokument.Pozycje(0).JM)
        Finally
            ' The old mapping is written back under the row's name, so other tests still get
            ' PCE^SZT.
            Rejestr_Zapisz(_Wiersz.Cells(0).Value, _Stare, False)
        End Try
    End Sub
End Class
