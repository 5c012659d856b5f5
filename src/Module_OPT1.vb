' Imports a batch of documents held in this module's structures into the accounting system through
' its CDN COM session objects. Zapisz_PLIK logs in, then passes either every document in
' JK_Dokumenty or the single JK_Dokument to Dodaj_Dokument. It counts them in the module-level
' licznik, so the demo limit of ten applies across all calls. Dodaj_Dokument opens a fresh session
' into the shared JK_OPT_Sesja, resolves or creates the payer and recipient contractors, and
' builds the header, numbering, payment form, optional attribute and lines, creating missing
' products along the way, before saving. JK_Dodaj_Schemat works on that same shared session and
' leaves saving to its caller, and Zamien_JM maps unit names through the caret-separated pairs in
' Mapowanie_JM.
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Progress
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Licencja
Imports JK_Bibliotekax_4.Module_JK_Tabele


Module Module_OPT1

    Public GenerujDokumenty_BLAD As Boolean = False
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Public Podmioty
    Public _DataTable As New DataTable
    Public _load As Boolean = True
    ''' <summary>
    ''' Each entry is a "source^target" pair, and Zamien_JM compares the source case-insensitively.
    ''' An entry that matches must contain a caret, otherwise reading tb(1) throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Mapowanie_JM() As String
    Public Domyslna_JM As String
    ''' <summary>
    ''' Address and contact data of one contractor; a non-blank KontoBankowe leads Dodaj_Dokument to
    ''' call JK_Dodaj_Schemat when contractor updating is switched on.
    ''' </summary>
    Public Structure _Adres
        Dim Ulica As String
        Dim KodPocztowy As String
        Dim Miasto As String
        Dim NrDomu As String
        Dim NrLokalu As String
        Dim Telefon As String
        Dim Email As String
        Dim KontoBankowe As String
    End Structure
    ''' <summary>
    ''' Kod is the lookup key in Dodaj_Dokument: the contractor is found by Knt_Kod, and the other
    ''' fields are only used to create it or, with the update box checked, to overwrite it.
    ''' Dodaj_Dokument does not read KntID.
    ''' </summary>
    Public Structure _Kontrahent
        Dim KntID As Integer
        Dim Nip As String
        Dim Kod As String
        Dim Nazwa1 As String
        Dim Nazwa2 As String
        Dim Nazwa3 As String
        Dim Adres As _Adres
    End Structure
    ''' <summary>
    ''' One document to import: a header plus an array of lines that stays Nothing until the first
    ''' DodajPozycje call.
    ''' </summary>
    Public Structure _Dokument
        Dim Naglowek As _Naglowek
        Dim Pozycje() As _Pozycja
        ''' <summary>
        ''' Grows Pozycje by one and stores the line at the end: Nothing becomes a one-element
        ''' array, and an array of length 3 is redimensioned to upper bound 3, i.e. length 4, with
        ''' the new line at index 3. Because _Dokument is a structure, the call changes only the
        ''' variable it is made on; a copy taken earlier keeps the old lines.
        ''' </summary>
        Public Sub DodajPozycje(Pozycja As _Pozycja)
            If IsNothing(Pozycje) Then
                ReDim Preserve Pozycje(0)
            Else
                ReDim Preserve Pozycje(Pozycje.Length)
            End If
            Pozycje(Pozycje.Length - 1) = Pozycja
        End Sub
    End Structure
    ''' <summary>
    ''' TYP_DOKUMENTU is a String but is compared with the number 301 in Dodaj_Dokument, so it must
    ''' hold digits. NUMER_PELNY becomes the foreign number and, for other types, drives numbering;
    ''' the Razem totals are not read there.
    ''' </summary>
    Public Structure _Naglowek
        Dim TYP_DOKUMENTU As String
        Dim RODZAJ_DOKUMENTU As String
        Dim NUMER_PELNY As String
        Dim DATA_WYSTAWIENIA As Date
        Dim DATA_OPERACJI As Date
        Dim DATA_DOKUMENTU As Date
        Dim OPIS As String
        Dim PLATNIK As _Kontrahent
        Dim ODBIORCA As _Kontrahent
        Dim SPRZEDAWCA As _Kontrahent
        Dim Termin As Date
        Dim Waluta As String
        Dim FormaPlat As String
        Dim RazemNetto As Double
        Dim RazemVAT As Double
        Dim RazemBrutto As Double
        Dim Umowa_Zamowienie As String
    End Structure
    ''' <summary>
    ''' For a product that already exists only Ilosc, KodTowaru, Nazwa and Cena are applied; JM, the
    ''' VAT rate and flag, EAN, NrKatalogowy and Opis are used only when the product has to be
    ''' created.
    ''' </summary>
    Public Structure _Pozycja
        Dim KodTowaru As String
        Dim Nazwa As String
        Dim Ilosc As Double
        Dim Cena As Double
        Dim StawkaVAT As Double
        Dim StawkaVAT_FLAGA As Double
        Dim JM As String
        Dim Przelicznik As String
        Dim Opis As String
        Dim EAN As String
        Dim NrKatalogowy As String
    End Structure
    ''' <summary>
    ''' Documents imported in multi-file mode; entries with an empty payer code are skipped.
    ''' </summary>
    Public JK_Dokumenty() As _Dokument
    Public _Nip_Nieokreslony As String = ""
    Public tbl_Faktury As New ArrayList
    Public liczba_faktur As Integer = 0
    Public demo As Boolean = True
    ''' <summary>
    ''' Running count of documents passed to Dodaj_Dokument. It is not reset in this module, so the
    ''' demo limit of ten applies across repeated calls of Zapisz_PLIK.
    ''' </summary>
    Public licznik As Integer = 0
    ''' <summary>
    ''' The document imported when Zapisz_PLIK is called without the multi-file flag.
    ''' </summary>
    Public JK_Dokument As _Dokument

    ''' <summary>
    ''' Upper-cases the unit, then returns the upper-cased target of the first entry whose source
    ''' matches; with no match the upper-cased input comes back. Example: with "szt^SZT." and
    ''' "kg^KG", "Szt" gives "SZT." and "op" gives "OP". Mapowanie_JM must be assigned, as For Each
    ''' over Nothing throws.
    ''' </summary>
    Public Function Zamien_JM(_JM As String) As String
        _JM = _JM.ToUpper
        For Each Mapa As String In Mapowanie_JM
            Dim tb() As String = Mapa.Split("^")
            If tb(0).ToUpper = _JM Then
                _JM = tb(1).ToUpper
                Exit For
            End If
        Next
        Return _JM
    End Function

    Public Sub Zapisz_PLIK(_wiele_Plikow As Boolean)

        ' Logs out before logging in again; if the login returns False nothing is imported and the
        ' form is left unchanged.
        Wylogowanie(Nothing, False)
        If JK_Bibliotekax_4.JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;PK", form1.TSCB_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login, False, Nothing, False) Then
            ' This message shows the count before this call adds anything, so on the first call it
            ' reports 0 of 10.
            If _Czy_Wersja_Demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów (przeniesiono: " & licznik & " z 10).", False, "", False, False)
            End If
            If _wiele_Plikow Then
                ' Demo example with 12 documents and licznik at 0: documents 1 to 10 are added,
                ' the 11th raises licznik to 11, the message is written and the loop ends, so 11
                ' and 12 are not added.
                For Each _Dokument As _Dokument In JK_Dokumenty
                    ' Concatenating with "" turns a Nothing code into an empty string, so
                    ' documents without a payer code are skipped and not counted.
                    If (_Dokument.Naglowek.PLATNIK.Kod & "") <> "" Then
                        licznik += 1
                        If _Czy_Wersja_Demo And licznik > 10 Then
                            Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów (przeniesiono: " & licznik & " z 10) - więcej nie przeniosę!", False, "", False, False)
                            Exit For
                        End If
                        Dodaj_Dokument(licznik, _Dokument)
                    End If
                Next
            Else
                ' Single mode counts the document before the demo check, so past the limit licznik
                ' keeps growing on each call.
                licznik += 1
                If _Czy_Wersja_Demo And licznik > 10 Then
                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów (przeniesiono: " & licznik & " z 10) - więcej nie przeniosę!", False, "", False, False)
                Else
                    Dodaj_Dokument(licznik, JK_Dokument)
                End If
            End If
            ' Per-document failures are only logged by Dodaj_Dokument, so the logout, final
            ' message and disabled save button follow in every case.
            Wylogowanie(Nothing, False)
            Form_Status_Dodaj_Opis("#NZakończono import pliku.", False, "", False, False)
            form1.Button_Zapisz.Enabled = False
            form1.TSL_Status.Text = "Koniec."
        End If
    End Sub
    ''' <summary>
    ''' Every failure inside is caught by the outer handler and written to the status form, so the
    ''' caller always goes on to the next document. The licznik parameter hides the module field of
    ''' the same name.
    ''' </summary>
    Public Sub Dodaj_Dokument(licznik As Integer, _JK_Dokument As _Dokument)
        Try
            Form_Status_Dodaj_Opis("Generuję zapisy dla kontrahenta: " & _JK_Dokument.Naglowek.PLATNIK.Nazwa1, False, "", False, False)
            form1.TSL_Status.Text = "Generuję zapisy dla kontrahenta: " & vbCrLf & _JK_Dokument.Naglowek.PLATNIK.Nazwa1
            ' DoEvents lets the form repaint the status text before the COM calls.
            My.Application.DoEvents()

            Dim czy_brak_faktury_Korygowanej As Boolean = True
            ' For type 301, tranag is searched for a type-301 document whose foreign number equals
            ' NUMER_PELNY (quotes doubled for SQL). Any match skips the whole body without a
            ' further message.
            If _JK_Dokument.Naglowek.TYP_DOKUMENTU = 301 Then
                Dim tbl_KORYGOWANY_NUMER_FISKALNY As DataTable = Tabela_Select("trn_numerpelny", "cdn.tranag", " TrN_NumerObcy = '" & Replace(_JK_Dokument.Naglowek.NUMER_PELNY & "", "'", "''") & "' and TrN_TypDokumentu = 301 ", "", False, 0)
                If tbl_KORYGOWANY_NUMER_FISKALNY.Rows.Count > 0 Then
                    czy_brak_faktury_Korygowanej = False
                End If
            End If
            If (_JK_Dokument.Naglowek.TYP_DOKUMENTU = 301 And czy_brak_faktury_Korygowanej) Or _JK_Dokument.Naglowek.TYP_DOKUMENTU <> 301 Then
                ' A new session is opened per document and stored in the shared JK_OPT_Sesja,
                ' which JK_Dodaj_Schemat also uses.
                JK_OPT_Sesja = JK_OPT_Login.CreateSession


                Dim rPlatnik As New CDNHeal.Kontrahent
                Try
                    ' Item throws when no contractor has this code. The catch creates the
                    ' contractor instead, so a missing code ends up as a new record rather than an
                    ' error; with "!NIEOKREŚLONY!" chosen on the form, that contractor is used.
                    rPlatnik = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(_JK_Dokument.Naglowek.PLATNIK.Kod & "", "'", "''") & "'")
                Catch ex As Exception When form1.RadioButton_Nieokreslony.Checked
                    rPlatnik = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
                Catch ex As Exception
                    ' Name parts are joined with single spaces, so an empty part leaves a blank:
                    ' "ABC", "Sp. z o.o.", "" gives "ABC Sp. z o.o. ". The country is always
                    ' "Polska".
                    rPlatnik = JK_OPT_Dodaj_KNT_dla_VAT(JK_OPT_Login, JK_OPT_Sesja, False, False, False, "", _JK_Dokument.Naglowek.PLATNIK.Kod & "", _JK_Dokument.Naglowek.PLATNIK.Nip & "", _JK_Dokument.Naglowek.PLATNIK.Nazwa1 & " " & _JK_Dokument.Naglowek.PLATNIK.Nazwa2 & " " & _JK_Dokument.Naglowek.PLATNIK.Nazwa3, _JK_Dokument.Naglowek.PLATNIK.Adres.KodPocztowy & "", _JK_Dokument.Naglowek.PLATNIK.Adres.Miasto & "", _JK_Dokument.Naglowek.PLATNIK.Adres.Ulica & "", _JK_Dokument.Naglowek.PLATNIK.Adres.Telefon & "", _JK_Dokument.Naglowek.PLATNIK.Adres.Email & "", "Polska")
                End Try
                Try
                    ' The update re-reads the contractor by the file's code. If that throws, for
                    ' example after the shared !NIEOKREŚLONY! contractor was used, the catch skips
                    ' the update and rPlatnik keeps the contractor found above.
                    If form1.CheckBox_Aktualizuj_KNT.Checked Then
                        'Pobierz kontrahenta po KNT KOD
                        rPlatnik = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(_JK_Dokument.Naglowek.PLATNIK.Kod & "", "'", "''") & "'")

                        'Uzupełnienie danych kontrahenta
                        rPlatnik.Nazwa1 = _JK_Dokument.Naglowek.PLATNIK.Nazwa1 & ""
                        rPlatnik.Nazwa2 = _JK_Dokument.Naglowek.PLATNIK.Nazwa2 & ""
                        rPlatnik.Nazwa3 = _JK_Dokument.Naglowek.PLATNIK.Nazwa3 & ""

                        rPlatnik.Adres.Ulica = _JK_Dokument.Naglowek.PLATNIK.Adres.Ulica & ""
                        rPlatnik.Adres.KodPocztowyZKreska = _JK_Dokument.Naglowek.PLATNIK.Adres.KodPocztowy & ""
                        rPlatnik.Adres.Miasto = _JK_Dokument.Naglowek.PLATNIK.Adres.Miasto & ""
                        rPlatnik.Adres.NrDomu = _JK_Dokument.Naglowek.PLATNIK.Adres.NrDomu & ""
                        rPlatnik.Adres.NrLokalu = _JK_Dokument.Naglowek.PLATNIK.Adres.NrLokalu & ""
                        rPlatnik.Telefon = _JK_Dokument.Naglowek.PLATNIK.Adres.Telefon & ""
                        rPlatnik.Email = _JK_Dokument.Naglowek.PLATNIK.Adres.Email & ""
                        ' An account becomes a payment scheme only when non-blank; the payer's
                        ' RachunekNr is not set, unlike the recipient's below.
                        If (_JK_Dokument.Naglowek.PLATNIK.Adres.KontoBankowe & "").Trim <> "" Then
                            JK_Dodaj_Schemat(_JK_Dokument, rPlatnik, (_JK_Dokument.Naglowek.PLATNIK.Adres.KontoBankowe & "").Trim)
                        End If
                        ' This save also stores any scheme JK_Dodaj_Schemat added, because that
                        ' method does not save.
                        JK_OPT_Sesja.Save()
                        oo()
                    End If
                Catch ex As Exception
                    oo()
                End Try

                'Dodanie odbiorcy
                Dim rOdbiorca As New CDNHeal.Kontrahent
                Try
                    ' The recipient is resolved like the payer: by code, then the shared
                    ' !NIEOKREŚLONY! contractor when that option is chosen, else a newly created
                    ' contractor.
                    rOdbiorca = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(_JK_Dokument.Naglowek.ODBIORCA.Kod & "", "'", "''") & "'")
                Catch ex As Exception When form1.RadioButton_Nieokreslony.Checked
                    rOdbiorca = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
                Catch ex As Exception
                    rOdbiorca = JK_OPT_Dodaj_KNT_dla_VAT(JK_OPT_Login, JK_OPT_Sesja, False, False, False, "", _JK_Dokument.Naglowek.ODBIORCA.Kod & "", _JK_Dokument.Naglowek.ODBIORCA.Nip & "", _JK_Dokument.Naglowek.ODBIORCA.Nazwa1 & " " & _JK_Dokument.Naglowek.ODBIORCA.Nazwa2 & " " & _JK_Dokument.Naglowek.ODBIORCA.Nazwa3, _JK_Dokument.Naglowek.ODBIORCA.Adres.KodPocztowy & "", _JK_Dokument.Naglowek.ODBIORCA.Adres.Miasto & "", _JK_Dokument.Naglowek.ODBIORCA.Adres.Ulica & "", _JK_Dokument.Naglowek.ODBIORCA.Adres.Telefon & "", _JK_Dokument.Naglowek.ODBIORCA.Adres.Email & "", "Polska")
                End Try

                Try
                    If form1.CheckBox_Aktualizuj_KNT.Checked Then
                        rOdbiorca.Nazwa1 = _JK_Dokument.Naglowek.ODBIORCA.Nazwa1 & ""
                        rOdbiorca.Nazwa2 = _JK_Dokument.Naglowek.ODBIORCA.Nazwa2 & ""
                        rOdbiorca.Nazwa3 = _JK_Dokument.Naglowek.ODBIORCA.Nazwa3 & ""

                        rOdbiorca.Adres.Ulica = _JK_Dokument.Naglowek.ODBIORCA.Adres.Ulica & ""
                        rOdbiorca.Adres.KodPocztowyZKreska = _JK_Dokument.Naglowek.ODBIORCA.Adres.KodPocztowy & ""
                        rOdbiorca.Adres.Miasto = _JK_Dokument.Naglowek.ODBIORCA.Adres.Miasto & ""
                        rOdbiorca.Adres.NrDomu = _JK_Dokument.Naglowek.ODBIORCA.Adres.NrDomu & ""
                        rOdbiorca.Adres.NrLokalu = _JK_Dokument.Naglowek.ODBIORCA.Adres.NrLokalu & ""
                        rOdbiorca.Telefon = _JK_Dokument.Naglowek.ODBIORCA.Adres.Telefon & ""
                        rOdbiorca.Email = _JK_Dokument.Naglowek.ODBIORCA.Adres.Email & ""

                        rOdbiorca.RachunekNr = _JK_Dokument.Naglowek.ODBIORCA.Adres.KontoBankowe & ""
                        If (_JK_Dokument.Naglowek.ODBIORCA.Adres.KontoBankowe & "").Trim <> "" Then
                            JK_Dodaj_Schemat(_JK_Dokument, rOdbiorca, (_JK_Dokument.Naglowek.ODBIORCA.Adres.KontoBankowe & "").Trim)
                        End If
                        ' Errors in the recipient update are absorbed by the catch, and the
                        ' document is built with the contractor as already resolved.
                        JK_OPT_Sesja.Save()
                    End If
                Catch ex As Exception
                    oo()
                End Try

                'Utworzenie nowego dokumentu
                Dim rDokument As CDNHlmn.DokumentHaMag = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag").AddNew
                ' Type and kind are copied straight from the file; Samofakturowanie is set to 1
                ' only for type 301.
                rDokument.Rodzaj = _JK_Dokument.Naglowek.RODZAJ_DOKUMENTU
                rDokument.TypDokumentu = _JK_Dokument.Naglowek.TYP_DOKUMENTU
                If _JK_Dokument.Naglowek.TYP_DOKUMENTU = 301 Then
                    rDokument.Samofakturowanie = 1
                End If
                ' Both the ID fields and the objects are set for payer and recipient, and the NIP
                ' comes from the contractor record, not the file.
                rDokument.PodmiotTyp = rPlatnik.PodmiotTyp
                rDokument.PodID = rPlatnik.ID
                rDokument.Podmiot = rPlatnik
                rDokument.PodNipE = rPlatnik.Nip

                rDokument.OdbiorcaTyp = rOdbiorca.PodmiotTyp
                rDokument.OdbID = rOdbiorca.ID
                rDokument.Odbiorca = rOdbiorca
                rDokument.OdbNipE = rOdbiorca.Nip

                rDokument.NumerObcy = _JK_Dokument.Naglowek.NUMER_PELNY & ""

                ' Dates are passed as yyyy-MM-dd strings.
                rDokument.DataDok = Format(_JK_Dokument.Naglowek.DATA_DOKUMENTU, "yyyy-MM-dd")
                rDokument.DataSprzedazy = Format(_JK_Dokument.Naglowek.DATA_OPERACJI, "yyyy-MM-dd")
                rDokument.DataWys = Format(_JK_Dokument.Naglowek.DATA_WYSTAWIENIA, "yyyy-MM-dd")
                ' Numer defaults to 1 and is replaced only in the branches below; it goes into the
                ' numerator after the first save further down.
                Dim Tmp_Numerator As OP_KASBOLib.Numerator = rDokument.Numerator
                Dim Numer As Integer = 1

                ' The full number is split on "/". T1 and D1 are tested on segment 0 first; every
                ' other branch reads segment 3. So a number with fewer than four segments that
                ' starts with neither T1 nor D1 raises IndexOutOfRangeException, the outer handler
                ' logs it, and the document is not saved; so is a number with no known symbol.
                If Not rDokument.TypDokumentu = 301 Then
                    Dim tbl_numer = (_JK_Dokument.Naglowek.NUMER_PELNY & "").Split("/")
                    ' Examples: "T1/7" picks definition T1 and number 7; "A/B/42/TA" picks TA and
                    ' 42; "15/A/B/FVT" picks FVT and 15. The chosen segment is converted
                    ' implicitly to Integer, so a non-numeric part throws and the document is not
                    ' saved.
                    If tbl_numer(0) = "T1" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = 'T1'")
                        Numer = tbl_numer(1)
                    ElseIf tbl_numer(0) = "D1" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = 'D1'")
                        Numer = tbl_numer(1)
                    ElseIf tbl_numer(3) = "TA" Or tbl_numer(3) = "TAO" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & tbl_numer(3) & "'")
                        Numer = tbl_numer(2)
                    ElseIf tbl_numer(3) = "FVT" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & tbl_numer(3) & "'")
                        Numer = tbl_numer(0)
                    ElseIf tbl_numer(3) = "FVTO" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & tbl_numer(3) & "'")
                        Numer = tbl_numer(0)
                    ElseIf tbl_numer(3) = "DA" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & tbl_numer(3) & "'")
                        Numer = tbl_numer(2)
                    ElseIf tbl_numer(3) = "FVD" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = '" & tbl_numer(3) & "'")
                        Numer = tbl_numer(0)
                    Else
                        ' An unknown symbol aborts this document through the outer handler, which
                        ' logs the message below.
                        oo()
                        Throw New Exception("Nieznany symbol w numerze dokumentu: " & _JK_Dokument.Naglowek.NUMER_PELNY)
                    End If
                Else
                    ' Type 301 takes its definition from the selected company name: first three
                    ' letters "del" in any case give D1, any other name T1. The number is then
                    ' left to the numerator.
                    If Mid(form1.TSCB_Wielofirmowosc.Text, 1, 3).ToUpper = "DEL" Then
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = 'D1'")
                    Else
                        Tmp_Numerator.DefinicjaDokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item("DDf_Symbol = 'T1'")
                    End If

                End If


                ' The payment form is looked up by exact name; if none matches, Item throws and
                ' the outer handler abandons the document. The due date is copied only when
                ' CzyGotowkaOdroczona is 1.
                rDokument.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Replace(_JK_Dokument.Naglowek.FormaPlat & "", "'", "''") & "'")
                If rDokument.FormaPlatnosci.CzyGotowkaOdroczona = 1 Then
                    rDokument.Termin = _JK_Dokument.Naglowek.Termin
                End If

                ' A non-blank order reference goes into the remarks with a fixed prefix and into a
                ' document attribute.
                If Not IsNothing(_JK_Dokument.Naglowek.Umowa_Zamowienie) AndAlso _JK_Dokument.Naglowek.Umowa_Zamowienie.Trim <> "" Then
                    rDokument.Uwagi = "[Umowa_Zamowienie]: " & _JK_Dokument.Naglowek.Umowa_Zamowienie

                    'Dodanie atrybutu
                    Dim rDeAtr As CDNTwrb1.DefAtrybutClass
                    ' The definition is found by code, then by name. Only if both lookups throw is
                    ' it created and saved at once, so later documents find it by code.
                    Try
                        rDeAtr = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item("DeA_Kod = 'Umowa_Zamowienie' ")
                    Catch ex As Exception
                        Try
                            rDeAtr = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item("DeA_Nazwa = 'Umowa_Zamowienie' ")
                        Catch
                            rDeAtr = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").AddNew
                            rDeAtr.Typ = 4
                            rDeAtr.Format = 1
                            rDeAtr.Kod = "Umowa_Zamowienie"
                            rDeAtr.Nazwa = "Umowa_Zamowienie"
                            JK_OPT_Sesja.Save()
                        End Try
                    End Try

                    Dim rDokAtr As CDNTwrb1.DokAtrybutClass
                    Try
                        ' An attribute already tied to this definition on the document is reused;
                        ' otherwise one is added, so the value is written once.
                        rDokAtr = rDokument.Atrybuty.Item(" DAt_DeAId = " & rDeAtr.ID & " ")
                    Catch ex2 As Exception
                        rDokAtr = rDokument.Atrybuty.AddNew
                        rDokAtr.DeAID = rDeAtr.ID
                    End Try

                    rDokAtr.Wartosc = _JK_Dokument.Naglowek.Umowa_Zamowienie
                End If

                ' For Each over a Nothing Pozycje throws, and the outer handler then drops the
                ' whole document.
                For Each _Pozycja As _Pozycja In _JK_Dokument.Pozycje

                    Dim rPozycja As CDNHlmn.ElementHaMag = rDokument.Elementy.AddNew
                    ' If any assignment below throws, the catch creates a product with this code
                    ' and fills the same line again.
                    Try
                        rPozycja.IloscJM = _Pozycja.Ilosc
                        rPozycja.TowarKod = _Pozycja.KodTowaru & ""
                        ' The file's name overrides the product name only when non-blank.
                        If (_Pozycja.Nazwa & "").Trim <> "" Then
                            rPozycja.UstawNazweTowaru(_Pozycja.Nazwa & "")
                        End If

                        rPozycja.Cena0 = _Pozycja.Cena
                        rPozycja.CenaT = _Pozycja.Cena

                    Catch ex As Exception

                        'Dodam jeszcze raz
                        Form_Status_Dodaj_Opis("#P    Dodaję towar: " & _Pozycja.KodTowaru, False, "", False, False)
                        ' The product is built and saved in a separate session, then read back by
                        ' code through the document's session and assigned to the line.
                        Dim Sesja_Nowa = JK_OPT_Login.CreateSession
                        Dim Sesja_Towary As CDNTwrb1.Towary = Sesja_Nowa.CreateObject("CDN.Towary")
                        Dim Towar_Element As CDNTwrb1.Towar = Sesja_Towary.AddNew
                        Towar_Element.Kod = _Pozycja.KodTowaru
                        Towar_Element.Produkt = 0
                        Towar_Element.Typ = 1
                        Towar_Element.Nazwa = _Pozycja.Nazwa & ""
                        If (_Pozycja.NrKatalogowy & "").Trim <> "" Then
                            Towar_Element.NumerKat = _Pozycja.NrKatalogowy & ""
                        End If
                        Towar_Element.Opis = _Pozycja.Opis & ""
                        If (_Pozycja.EAN & "").Trim <> "" Then
                            Towar_Element.EAN = _Pozycja.EAN & ""
                        End If
                        ' Sales and purchase VAT rate and flag both take the file's values; JM is
                        ' copied without passing through Zamien_JM.
                        Towar_Element.Stawka = _Pozycja.StawkaVAT
                        Towar_Element.StawkaZak = _Pozycja.StawkaVAT
                        Towar_Element.Flaga = _Pozycja.StawkaVAT_FLAGA
                        Towar_Element.FlagaZak = _Pozycja.StawkaVAT_FLAGA
                        Towar_Element.JM = _Pozycja.JM
                        Sesja_Nowa.Save()

                        rPozycja.Towar = JK_OPT_Sesja.CreateObject("CDN.Towary").item(" Twr_Kod = '" & Replace(_Pozycja.KodTowaru & "", "'", "''") & "' ")

                        rPozycja.Cena0 = _Pozycja.Cena
                        rPozycja.CenaT = _Pozycja.Cena
                        rPozycja.IloscJM = _Pozycja.Ilosc

                    End Try
                Next

                ' The document and its lines are saved first. Only then is the parsed number
                ' written into the numerator for non-301 types, followed by a second save.
                JK_OPT_Sesja.Save()
                If Not rDokument.TypDokumentu = 301 Then
                    Tmp_Numerator.NumerNr = Numer
                End If
                JK_OPT_Sesja.Save()

                ' The full number and net total are read from the saved document, not from the
                ' file's header.
                Form_Status_Dodaj_Opis("#ZZapisano dokument " & rDokument.NumerPelny & " wartość netto:" & rDokument.RazemNetto, False, "", False, False)
            End If
        Catch ex As Exception
            ' The inner exception's message is appended when one is present.
            If Not IsNothing(ex.InnerException) Then
                Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message, False, "", False, False)
            Else
                Form_Status_Dodaj_Opis("#CBłąd generowania zapisu! " & vbCrLf & ex.Message, False, "", False, False)
            End If
        End Try
        ' DoEvents runs after success and failure alike, so the status form shows the outcome
        ' before the next document.
        My.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Payment form name used for new schemes. It is inserted into the query unescaped, so it must
    ''' not contain a single quote.
    ''' </summary>
    Public _FplNazwa As String = "przelew"
    ''' <summary>
    ''' Adds a scheme only when the contractor has none with this account. It is a single 100%
    ''' scheme using the payment form named by _FplNazwa. The session is not saved here; the caller
    ''' must save it.
    ''' </summary>
    Public Sub JK_Dodaj_Schemat(ByRef _JK_Dokument As _Dokument, ByRef rPlatnik As CDNHeal.Kontrahent, _KontoNR As String)
        Dim SchematPlatnosci As CDNHeal.SchematPlatnosci
        Try
            ' The scheme is looked up by contractor ID and exact account number; when one is
            ' found, the contractor is left unchanged.
            SchematPlatnosci = rPlatnik.SchematyPlatnosci.Item(" SPL_PodmiotID = " & rPlatnik.ID & " and Spl_RachunekNr  = '" & Replace(_KontoNR & "", "'", "''") & "' ")
            oo()
        Catch ex As Exception
            oo()
            ' Any failure while filling the new scheme is swallowed by the inner catch, so the
            ' scheme can be left partly filled.
            Try
                SchematPlatnosci = rPlatnik.SchematyPlatnosci.AddNew
                SchematPlatnosci.Podmiot = rPlatnik
                Dim Forma As OP_KASBOLib.FormaPlatnosciClass = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item(" FPl_Nazwa = '" & _FplNazwa & "' ")
                SchematPlatnosci.FormaPlatnosci = Forma
                SchematPlatnosci.NumerujZeroweLp()
                SchematPlatnosci.Procent = 100
                SchematPlatnosci.IBAN = 1
                ' The bank is found by characters 3 to 10 of the account: Mid from position 3,
                ' then its first 8. Example: "12345678901234567890123456" gives "34567890".
                Dim Bank As OP_KASBOLib.Bank = JK_OPT_Sesja.CreateObject("CDN.Banki").Item(" BNa_Numer = '" & Mid(Mid(_KontoNR, 3), 1, 8) & "' ")
                SchematPlatnosci.Bank = Bank
                SchematPlatnosci.RachunekNr = _KontoNR
                SchematPlatnosci.Reszta = 1
                oo()
            Catch ex2 As Exception
                oo()
            End Try

        End Try
    End Sub
End Module
