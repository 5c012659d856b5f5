' Loads sales documents from XML files into in-memory document objects, and imports driver and
' vehicle rows from a semicolon-separated CSV as contractors with attributes through a CDN COM
' session. For XML, Button_Wczytaj_Click (one file) or Button_Wczytaj_Folder_Click (every *.xml in
' a folder) passes the text to W400PL, which fills the shared JK_Dokument; the folder path also
' collects these into JK_Dokumenty. For drivers, Button1_Click fills the shared _DataTable and
' sets Czy_Import_Kierowcow, so the same Button_Zapisz_Click calls Dodaj_KNT instead of
' Zapisz_PLIK. A loader must therefore run before the save button, which each loader enables. Demo
' mode caps transfers at 10 through a counter kept in the registry.
Imports JK_Bibliotekax_4
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml

Public Class Form1

    Dim WartosciParagonów
    ''' <summary>
    ''' Chooses the branch of Button_Zapisz_Click: True after Button1_Click loads the driver CSV,
    ''' which leads to Dodaj_KNT, and False after either XML loader, which leads to Zapisz_PLIK.
    ''' </summary>
    Public Czy_Import_Kierowcow As Boolean = False
    ''' <summary>
    ''' Set to "XML" by both XML loaders before any parsing starts.
    ''' </summary>
    Public pom_TYP_PLIKU As String = ""
    ''' <summary>
    ''' Passed to Zapisz_PLIK: True after a folder load, where each file's document is stored in
    ''' JK_Dokumenty, and False after a single-file load, where only JK_Dokument is filled.
    ''' </summary>
    Public _wielePlikow As Boolean = False

    ''' <summary>
    ''' Registers the extra parameters with their defaults, sets the integration flags, wires the
    ''' company combo handler and opens the connection before the form is shown; the process ends
    ''' here if Tag equals False after Ustal_Connection.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        MyApp_Par_Dodatkowe.AddNew("Mapowanie JM <PCE^SZT#L^LITR#L.^LITR>", "PCE^SZT#L^LITR#L.^LITR")
        ' Read in Form1_Load into Domyslna_JM, which W400PL uses for any position whose JM element
        ' is empty.
        MyApp_Par_Dodatkowe.AddNew("Domyślna JM dla nowych towarów", "SZT")
        ' Read into _FplNazwa; Dodaj_KNT looks up the payment form by this name for each newly
        ' added contractor.
        MyApp_Par_Dodatkowe.AddNew("Nazwa formy płatności", "przelew")
        JK_Dodaj_Handler_MouseEnter_Leave(Me)

        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False


        ' The handler has no Handles clause, so this line is its only subscription; adding it a
        ' second time would make each company change rebuild the connection twice.
        AddHandler TSCB_Wielofirmowosc.SelectedIndexChanged, AddressOf TSCB_Wielofirmowosc_SelectedIndexChanged

        Ustal_Connection(Me, True, "KB;KP", True)


        ' Tag is compared with False after Ustal_Connection has received the form; End stops the
        ' whole process at once, so no later constructor line and no Load handler runs.
        If Tag = False Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Prepares the status bars, caches the demo flag and reads the stored parameters into the
    ''' shared fields that W400PL and Dodaj_KNT use later; _load is cleared only at the very end.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        TSL_Status.TextAlign = ContentAlignment.MiddleLeft

        ' demo is a copy taken once at load; Wczytaj_PLIK_UBER_xls reads this copy, while the
        ' other loaders read _Czy_Wersja_Demo directly.
        demo = _Czy_Wersja_Demo

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
        ' The title combines the licence edition with the assembly version from
        ' My.Application.Info.
        Text = "Import HA z XML" & " [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"

        JK_OPT_Wielofirmowosc(Me, True)

        My.Application.DoEvents()

        ' Split("#") gives one array entry per mapping pair, e.g. "PCE^SZT#L^LITR" becomes
        ' {"PCE^SZT", "L^LITR"}.
        Mapowanie_JM = Rejestr_Odczytaj("Mapowanie JM <PCE^SZT#L^LITR#L.^LITR>", False).ToString.Trim.Split("#")
        Domyslna_JM = Rejestr_Odczytaj("Domyślna JM dla nowych towarów", False).ToString

        TSL_Status.TextAlign = ContentAlignment.MiddleLeft

        TSL_Status.Font = New Drawing.Font(TSL_Status.Font.SystemFontName, 8, FontStyle.Regular)

        ' Kept as text for the lookup in Dodaj_KNT, where its apostrophes are doubled before it is
        ' placed in the filter.
        _FplNazwa = Rejestr_Odczytaj("Nazwa formy płatności", False)

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub

    ''' <summary>
    ''' Single-file XML load: reads the chosen file as UTF-8 into one string and lets W400PL fill
    ''' JK_Dokument; the flags set first make Button_Zapisz_Click take the document path for one
    ''' file.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click

        Czy_Import_Kierowcow = False
        pom_TYP_PLIKU = "XML"
        _wielePlikow = False

        Dim _encoding As Encoding = Encoding.UTF8
        Dim _filter As String = "Plik XML|*.xml"
        Dim _FN As String = "*.xml"

        OpenFileDialog1.Filter = _filter
        OpenFileDialog1.FileName = _FN
        ' The dialog result is ignored; cancellation is detected below by FileName still holding
        ' the placeholder mask.
        OpenFileDialog1.ShowDialog()
        Refresh()

        ' FileName keeps the preset "*.xml" mask when the user cancels, so equality with _FN means
        ' nothing was chosen and the method returns before the progress bar is shown.
        If OpenFileDialog1.FileName = _FN Then

            Exit Sub
        End If

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

        Dim sr As StreamReader

        Dim WCZY_PLIK As String = ""

        Try

            ' The file is decoded as UTF-8 whatever encoding its XML declaration names, because
            ' LoadXml in W400PL receives an already decoded string.
            sr = New StreamReader(OpenFileDialog1.FileName, _encoding)


            WCZY_PLIK = sr.ReadToEnd()


            sr.Close()

            ' W400PL shows its own message and resets JK_Dokument on parse errors instead of
            ' throwing, so this Catch mainly handles errors from opening or reading the file.
            W400PL(WCZY_PLIK)


        Catch Exception As Exception

            JK_Progres_Ukryj(JK_Progres)

            JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "", "Błąd odczytu pliku XML||" &
                "Może wybrany jest zły typ pliku? ||" & Exception.Message, "", _Button_Ikona.OK,
                            "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

            Button_Zapisz.Text = "Rozpocznij import"

        End Try

        JK_Progres_Ukryj(JK_Progres)
        ' Runs after both success and failure, so the import button is enabled even when the read
        ' failed; after a failed parse JK_Dokument is an empty new document.
        Button_Zapisz.Enabled = True


    End Sub

    ''' <summary>
    ''' Folder XML load: parses every *.xml file in the chosen folder through W400PL and keeps each
    ''' resulting document in JK_Dokumenty, with the flags set so Button_Zapisz_Click saves them as
    ''' a batch.
    ''' </summary>
    Private Sub Button_Wczytaj_Folder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj_Folder.Click

        Czy_Import_Kierowcow = False
        pom_TYP_PLIKU = "XML"
        _wielePlikow = True

        ' Starting from an empty array means a cancelled folder dialog leaves no documents from an
        ' earlier load.
        JK_Dokumenty = New _Dokument() {}

        Dim _encoding As Encoding = Encoding.UTF8

        Refresh()

        ' The last folder used is read with an empty default and stored again only after the user
        ' confirms with OK.
        FolderBrowserDialog1.SelectedPath = JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia ścieżka do plików", "")

        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then

            JK_Rejestry.Rejestr_Zapisz("Ostatnia ścieżka do plików", FolderBrowserDialog1.SelectedPath, False)

            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Dim sr As StreamReader

            Dim WCZY_PLIK As String = ""

            Try

                Application.DoEvents()

                ' Only the chosen folder itself is searched, by the *.xml mask, and the files are
                ' handled in the order GetFiles returns them.
                Dim pliki As String() = System.IO.Directory.GetFiles(FolderBrowserDialog1.SelectedPath, "*.xml")

                Application.DoEvents()

                ' The array gets one slot here and one more per file before that file is parsed,
                ' so the n-th file's document lands at index n: with three files the length ends
                ' at 4, indices 1 to 3 hold documents and index 0 stays as this ReDim created it.
                ReDim Preserve JK_Dokumenty(0)

                For Each plik As String In pliki

                    ReDim Preserve JK_Dokumenty(JK_Dokumenty.Length)


                    sr = New StreamReader(plik, _encoding)


                    WCZY_PLIK = sr.ReadToEnd()


                    sr.Close()

                    ' W400PL overwrites the shared JK_Dokument; after a parse error it holds a
                    ' fresh empty document, which is still stored in this file's slot.
                    W400PL(WCZY_PLIK)

                    ' Length - 1 is the slot just added by the ReDim above, so each document is
                    ' copied out before the next file overwrites JK_Dokument.
                    JK_Dokumenty(JK_Dokumenty.Length - 1) = JK_Dokument

                    Application.DoEvents()

                Next

            Catch Exception As Exception

                ' A read error ends the loop; documents already stored for earlier files stay in
                ' JK_Dokumenty.
                JK_Progres_Ukryj(JK_Progres)

                JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "", "Błąd odczytu pliku XML||" &
                    "Może wybrany jest zły typ pliku? ||" & Exception.Message, "", _Button_Ikona.OK,
                                "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

                Button_Zapisz.Text = "Rozpocznij import"

            End Try

            ' Runs after success or failure, so the import button is enabled whenever a folder was
            ' confirmed.
            JK_Progres_Ukryj(JK_Progres)
            Button_Zapisz.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Routes by Czy_Import_Kierowcow: the document path checks the demo counter and calls
    ''' Zapisz_PLIK, while the driver path calls Dodaj_KNT for the wagon range set in the two
    ''' NumericUpDown controls.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click

        If Not Czy_Import_Kierowcow Then

            ' In demo mode the counter lives in the registry under HA_XML; it is created from the
            ' in-memory licznik when missing and then read back, so the limit carries over between
            ' runs.
            If _Czy_Wersja_Demo Then
                If Not Rejestr_Czy_jest("HA_XML", True) Then
                    Rejestr_Zapisz("HA_XML", licznik, True)
                End If

                licznik = CInt(Rejestr_Odczytaj("HA_XML", True))

            End If

            ' And is the non-short-circuit operator, so both sides are evaluated; e.g. with
            ' licznik = 11 in demo mode the refusal reads "przeniesiono: 11 z 10" and Zapisz_PLIK
            ' is not called.
            If _Czy_Wersja_Demo And licznik > 10 Then

                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów " &
                                       "(przeniesiono: " & licznik & " z 10) - więcej nie przeniosę!", False, "", False, False)

            Else

                Zapisz_PLIK(_wielePlikow)

            End If


            If _Czy_Wersja_Demo Then
                ' The return value of Rejestr_Zapisz is assigned back to licznik, and the value
                ' stored is whatever licznik holds after Zapisz_PLIK, which the next run's limit
                ' check reads.
                licznik = Rejestr_Zapisz("HA_XML", licznik, True)
            End If


        Else

            ' NumericUpDown values are Decimal and are converted to Integer here.
            Dim _KNTOD As Integer = NumericUpDown1.Value
            Dim _KNTDO As Integer = NumericUpDown2.Value

            ' Dodaj_KNT runs only for an ascending range ending above zero: 5 to 3 or 0 to 0 does
            ' nothing, while 0 to 7 runs; wagon numbers listed in TextBox1 are not processed
            ' either when this test fails.
            If _KNTOD <= _KNTDO And _KNTDO > 0 Then
                Dodaj_KNT(_KNTOD, _KNTDO)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Switches the company database: builds a connection string with the selected item's value as
    ''' the catalog, replaces Connection_Baza and the shared command, then calls Tabeal_STAT and
    ''' Tabeal_Komunikaty; only when _Licencja_WersjaNr is above 1.
    ''' </summary>
    Private Sub TSCB_Wielofirmowosc_SelectedIndexChanged(sender As Object, e As EventArgs)

        'zmiana oddzialu

        If _Licencja_WersjaNr > 1 Then

            ' SelectedItem is late bound, so its value member is resolved at run time; IIf
            ' evaluates both credential branches before picking one, and its Object result is
            ' turned into text by ToString.
            Dim __connectionString As String = "Data Source=" + _Serwer +
                ";Initial Catalog=" +
                TSCB_Wielofirmowosc.SelectedItem.value +
                ";" + IIf(_Serwer_Integrated_Security,
                         "Integrated Security=True",
                         "user id=" + _Serwer_User +
                         ";password=" +
                         _Serwer_Haslo).ToString
            ' Errors while closing are swallowed so a connection that was never opened or is
            ' already broken does not block the switch.
            Try
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlConnection(__connectionString)
            ' Open is outside any Try, so a wrong catalog or bad credentials raise out of this
            ' event handler after the old connection has already been closed.
            Connection_Baza.Open()

            ' The shared command is recreated so it is bound to the new connection; every text
            ' command run through it gets a 15-second timeout.
            Tabela_WykonajPolecenie_Baza_Command = New SqlCommand()
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text

            ' Both refreshes run only after the new connection is open.
            Tabeal_STAT()
            Tabeal_Komunikaty("")

        End If

    End Sub

    ''' <summary>
    ''' Loads a CSV into _DataTable in two passes: each line is normalised into a temporary
    ''' New_&lt;name&gt; copy beside the source, the copy is queried through the ACE text driver and
    ''' deleted, and then biz_name, c_nip and v_nip are cleaned row by row.
    ''' </summary>
    Private Sub Wczytaj_PLIK1()


        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        Dim _filter As String = "Plik CSV|*.csv"
        Dim _FN As String = "*.csv"

        OpenFileDialog1.Filter = _filter
        OpenFileDialog1.FileName = _FN
        OpenFileDialog1.ShowDialog()
        Refresh()

        ' A cancelled dialog leaves the "*.csv" mask in FileName and returns before any file is
        ' touched, with Button_Zapisz left disabled.
        If OpenFileDialog1.FileName = _FN Then

            Exit Sub
        End If

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)


        Dim file_in As String
        Dim sr As StreamReader
        Dim file_out As String
        Dim sw As StreamWriter
        Dim linia As String
        Dim naglowek As Boolean = True


        Try

            file_in = OpenFileDialog1.FileName

            sr = New StreamReader(file_in)

            ' The temporary copy goes to the same folder, e.g. dir\a.csv becomes dir\New_a.csv,
            ' and its file name is also the table name used in the query below.
            file_out = Replace(OpenFileDialog1.FileName, OpenFileDialog1.SafeFileName, "New_" & OpenFileDialog1.SafeFileName)

            sw = New StreamWriter(file_out)

            linia = ""


            Try

                Do
                    ' ReadLine returns Nothing at end of file, which is the normal exit of this
                    ' loop.
                    linia = sr.ReadLine()
                    If IsNothing(linia) Then Exit Do

                    ' Up to two trailing semicolons are removed, one per check: "a;b;;;" ends as
                    ' "a;b;".
                    If linia.EndsWith(";") Then
                        linia = Mid(linia, 1, linia.Length - 1)
                    End If
                    If linia.EndsWith(";") Then
                        linia = Mid(linia, 1, linia.Length - 1)
                    End If
                    ' A line starting with a quote loses that first character, then a quote before
                    ' two semicolons is dropped and doubled quotes become single: "abc";;1 becomes
                    ' abc;;1.
                    If Mid(linia, 1, 1) = """" Then
                        linia = Mid(linia, 2)
                        linia = linia.Replace(""";;", ";;")
                        linia = linia.Replace("""""", """")
                    End If

                    linia = linia.Replace(Chr(130), "")
                    ' The header keeps its underscores: the columns biz_name, c_nip and v_nip are read below.
                    If Not naglowek Then linia = linia.Replace(Chr(95), "")
                    naglowek = False
                    ' Equals signs are removed from every line, the header included.
                    linia = linia.Replace(Chr(61), "")

                    ' Flushing after each line keeps the copy current on disk; StreamWriter writes
                    ' UTF-8 by default, which matches CharacterSet=65001 in the connection string
                    ' below.
                    sw.WriteLine(linia)
                    sw.Flush()

                    My.Application.DoEvents()

                Loop

            Catch Exception As Exception
            End Try


            ' Errors inside the read loop are swallowed above, so the lines written up to that
            ' point are loaded as if the file ended there.
            sr.Close()
            sr = Nothing
            sw.Close()
            sw = Nothing

            ' The text driver takes the folder as Data Source and the file as the table: removing
            ' New_<name> from file_out leaves the folder path with its trailing separator. HDR=Yes
            ' takes column names from the first line, which is why the header keeps its
            ' underscores.
            Dim _connectionString As String =
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" &
                file_out.Replace("New_" & OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""" &
                "Text;HDR=Yes;IMEX=1;FORMAT=CSVDelimited;CharacterSet=65001" & """"
            ' In demo mode TOP 10 limits the load to the first ten data rows.
            Dim _sqlCommandString As String =
                "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  " & 10 & " ", "") & " * FROM [" & "New_" &
                                                                                  OpenFileDialog1.SafeFileName & "]"

            Dim _Connection As New OleDbConnection(_connectionString)
            _Connection.Open()
            Dim _Command As OleDbCommand = New OleDbCommand(_sqlCommandString, _Connection)
            Dim _Adapter As New OleDbDataAdapter(_Command)

            _Adapter.Fill(_DataTable)

            _Adapter.Dispose()
            _Command.Dispose()
            _Connection.Close()
            _Connection.Dispose()

            Try
                ' The temporary copy is removed once the data is in memory; a failure to delete it
                ' is ignored.
                System.IO.File.Delete(file_out)
            Catch ex2 As Exception
            End Try


            ' Cleaning runs on loaded rows because the driver has already split the columns;
            ' biz_name, c_nip and v_nip must exist in the header, since a DataRow lookup of an
            ' unknown column throws and the outer Catch reports it.
            For Each row As DataRow In _DataTable.Rows

                If Not IsDBNull(row("biz_name")) Then
                    ' The two-character sequence backslash-N is removed from biz_name.
                    row("biz_name") = row("biz_name").ToString.Replace("\N", "")
                End If

                If Not IsDBNull(row("c_nip")) Then

                    row("c_nip") = row("c_nip").Replace("", "")
                    row("c_nip") = row("c_nip").Replace("", "")
                    row("c_nip") = row("c_nip").Replace("", "")
                    row("c_nip") = row("c_nip").Replace(Chr(3) & Chr(3) & "VAT Reg No" & Chr(3), "")
                    ' After the fixed marker built around control character Chr(3), every
                    ' remaining Chr(3), dot, the labels VAT ID, PL and NIP, spaces and hyphens are
                    ' stripped, e.g. "PL 111-222-33-44" becomes "1112223344".
                    row("c_nip") = row("c_nip").ToString.Replace(Chr(3), "").Replace(".", "").Replace("VAT ID",
                                                                                                      "").Replace(
                        "PL", "").Replace("NIP", "").Replace(" ", "").Replace("-", "").Trim

                End If

                ' v_nip is not checked for DBNull here; ToString turns a null into an empty
                ' string, and the fixed pol-nip marker ending in PL is removed before trimming.
                row("v_nip") = row("v_nip").ToString.Replace("pol-nip" & Chr(3) & "NIP" & Chr(3) & "PL", "").Trim

                ' AcceptChanges marks the edited row as unchanged, so the cleaned values become
                ' the row's original data.
                row.AcceptChanges()
            Next

            ' The count covers every row loaded, before the import applies any filtering.
            Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count

            Button_Zapisz.Refresh()

            Button_Zapisz.Enabled = True

            My.Application.DoEvents()

        Catch Exception As Exception

            JK_Progres_Ukryj(JK_Progres)

            JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd", Exception.Message,
                            "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

            Button_Zapisz.Text = "Rozpocznij import"

        End Try

        JK_Progres_Ukryj(JK_Progres)

    End Sub

    ''' <summary>
    ''' Loads the sheet named Sheet1 of an .xlsx or .xls workbook into _DataTable through ACE and
    ''' applies the same biz_name, c_nip and v_nip cleaning as Wczytaj_PLIK1, without a temporary
    ''' copy.
    ''' </summary>
    Private Sub Wczytaj_PLIK_UBER_xls()

        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        Dim _filter As String = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        Dim _FN As String = "*.xlsx"

        OpenFileDialog1.Filter = _filter
        OpenFileDialog1.FileName = _FN
        OpenFileDialog1.ShowDialog()
        Refresh()

        ' The preset mask is "*.xlsx", so a cancelled dialog fails this test and skips the whole
        ' load, leaving Button_Zapisz disabled.
        If OpenFileDialog1.FileName <> "*.xls" And OpenFileDialog1.FileName <> "*.xlsx" Then
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try


                Dim file_in As String

                file_in = OpenFileDialog1.FileName

                ' IMEX=1 makes the driver read mixed-type columns as text, and HDR=YES takes the
                ' column names from the first sheet row.
                Dim _connectionString As String =
                    "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName &
                    ";Extended Properties='Excel 12.0;HDR=YES;IMEX=1';"


                ' Uses the demo copy taken in Form1_Load; the sheet must be named Sheet1, or the
                ' command fails and the Catch below shows the error.
                Dim _sqlCommandString As String =
                    "SELECT " & IIf(demo, " TOP  " & 10 & " ", "") & " * FROM [Sheet1$]"
                Dim _Connection As New OleDbConnection(_connectionString)
                _Connection.Open()
                Dim _Command As OleDbCommand = New OleDbCommand(_sqlCommandString, _Connection)
                Dim _Adapter As New OleDbDataAdapter(_Command)

                _Adapter.Fill(_DataTable)

                _Adapter.Dispose()
                _Command.Dispose()
                _Connection.Close()
                _Connection.Dispose()

                For Each row As DataRow In _DataTable.Rows

                    If Not IsDBNull(row("biz_name")) Then
                        row("biz_name") = row("biz_name").ToString.Replace("\N", "")
                    End If

                    If Not IsDBNull(row("c_nip")) Then
                        row("c_nip") = row("c_nip").ToString.Replace("", "")
                        row("c_nip") = row("c_nip").ToString.Replace("", "")
                        row("c_nip") = row("c_nip").ToString.Replace("", "")
                        row("c_nip") = row("c_nip").ToString.Replace(Chr(3) & Chr(3) & "VAT Reg No" & Chr(3), "")
                        ' Same chain as in the CSV loader: fixed marker, then Chr(3), dots,
                        ' labels, spaces and hyphens are removed before trimming.
                        row("c_nip") = row("c_nip").ToString.Replace(Chr(3), "").Replace(".", "").Replace("VAT ID",
                                                                                                          "").Replace(
                            "PL", "").Replace("NIP", "").Replace(" ", "").Replace("-", "").Trim

                    End If

                    row("v_nip") = row("v_nip").ToString.Replace("pol-nip" & Chr(3) & "NIP" & Chr(3) & "PL",
                                                                 "").Trim

                    row.AcceptChanges()
                Next

                Button_Zapisz.Text = "Rozpocznij import, liczba faktur + paragonów: " & _DataTable.Rows.Count

                Button_Zapisz.Refresh()

                Button_Zapisz.Enabled = True

                My.Application.DoEvents()

            Catch Exception As Exception

                JK_Progres_Ukryj(JK_Progres)

                JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd", Exception.Message,
                             "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK,
                             -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

                Button_Zapisz.Text = "Rozpocznij import"

            End Try

            JK_Progres_Ukryj(JK_Progres)


        End If


    End Sub


    ''' <summary>
    ''' Parses one XML document string into a new JK_Dokument: header fields, the three parties with
    ''' their addresses, the totals, and one _Pozycja per POZYCJA element. Tags are matched
    ''' case-insensitively by upper-casing both sides, unknown tags are ignored, and any error shows
    ''' a message and leaves JK_Dokument as an empty new document instead of propagating.
    ''' </summary>
    Sub W400PL(ByVal dok As String)


        JK_Dokument = New _Dokument()

        Try

            Dim doc As XmlDocument = New XmlDocument()

            ' LoadXml failures reach the outer Catch and are reported as a structure error; errors
            ' while walking the tree reach the inner Catch and are reported as a decoding error.
            doc.LoadXml(dok)

            Try

                ' The walk is positional: the root element, its children, and their children,
                ' which are matched as NAGLOWEK or POZYCJE; so root/X/NAGLOWEK is read, while a
                ' NAGLOWEK directly under the root is not.
                For Each no1 In doc

                    If TypeOf no1 Is XmlElement Then

                        ' The loop variables are typed XmlElement, so a comment or text node at
                        ' these levels raises an invalid cast that ends parsing through the inner
                        ' Catch.
                        For Each no2 As XmlElement In no1

                            For Each no3 As XmlElement In no2

                                Select Case no3.Name.ToUpper

                                    Case "NAGLOWEK".ToUpper

                                        For Each no4 As XmlElement In no3

                                            Select Case no4.Name.ToUpper

                                                Case "TYP_DOKUMENTU".ToUpper
                                                    JK_Dokument.Naglowek.TYP_DOKUMENTU = no4.InnerText.Trim
                                                Case "RODZAJ_DOKUMENTU".ToUpper
                                                    JK_Dokument.Naglowek.RODZAJ_DOKUMENTU = no4.InnerText.Trim
                                                Case "NUMER_PELNY".ToUpper
                                                    JK_Dokument.Naglowek.NUMER_PELNY = no4.InnerText.Trim
                                                Case "DATA_WYSTAWIENIA".ToUpper
                                                    ' CDate parses with the current culture; an empty or
                                                    ' malformed date throws and discards the whole
                                                    ' document.
                                                    JK_Dokument.Naglowek.DATA_WYSTAWIENIA = CDate(no4.InnerText.Trim)
                                                Case "DATA_OPERACJI".ToUpper
                                                    JK_Dokument.Naglowek.DATA_OPERACJI = CDate(no4.InnerText.Trim)
                                                Case "DATA_DOKUMENTU".ToUpper
                                                    JK_Dokument.Naglowek.DATA_DOKUMENTU = CDate(no4.InnerText.Trim)
                                                Case "OPIS".ToUpper
                                                    JK_Dokument.Naglowek.OPIS = no4.InnerText.Trim
                                                Case "Umowa_Zamowienie".ToUpper
                                                    JK_Dokument.Naglowek.Umowa_Zamowienie = no4.InnerText.Trim

                                                Case "FormaPlatnosci".ToUpper
                                                    JK_Dokument.Naglowek.FormaPlat = no4.InnerText.Trim
                                                Case "Termin".ToUpper
                                                    ' An empty Termin copies DATA_OPERACJI as parsed so
                                                    ' far, so DATA_OPERACJI must come before Termin in
                                                    ' the header to be used; otherwise the field's
                                                    ' default value is copied.
                                                    If no4.InnerText.Trim = "" Then
                                                        JK_Dokument.Naglowek.Termin = JK_Dokument.Naglowek.DATA_OPERACJI
                                                    Else
                                                        JK_Dokument.Naglowek.Termin = CDate(no4.InnerText.Trim)
                                                    End If
                                                    oo()

                                                Case "PLATNIK".ToUpper

                                                    For Each no5 As XmlElement In no4
                                                        Select Case no5.Name.ToUpper
                                                            Case "KntID".ToUpper
                                                                ' CInt throws on an empty or non-numeric KntID, so
                                                                ' the element must hold a whole number whenever it
                                                                ' is present.
                                                                JK_Dokument.Naglowek.PLATNIK.KntID =
                                                                    CInt(no5.InnerText.Trim)
                                                            Case "Kod".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Kod =
                                                                    no5.InnerText.Trim
                                                            Case "Nip".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Nip =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa1".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Nazwa1 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa2".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Nazwa2 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa3".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Nazwa3 =
                                                                    no5.InnerText.Trim

                                                            ' KontoBankowe sits directly under the party element
                                                            ' but is stored in that party's Adres.
                                                            Case "KontoBankowe".ToUpper
                                                                JK_Dokument.Naglowek.PLATNIK.Adres.KontoBankowe =
                                                                    no5.InnerText.Trim

                                                            Case "Adres".ToUpper

                                                                For Each no6 As XmlElement In no5
                                                                    Select Case no6.Name.ToUpper
                                                                        Case "Ulica".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.Ulica =
                                                                                no6.InnerText.Trim
                                                                        Case "Miasto".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.Miasto =
                                                                                no6.InnerText.Trim
                                                                        Case "NrDomu".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.NrDomu =
                                                                                no6.InnerText.Trim
                                                                        Case "NrLokalu".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.NrLokalu =
                                                                                no6.InnerText.Trim
                                                                        Case "KodPocztowy".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.KodPocztowy =
                                                                                no6.InnerText.Trim
                                                                        Case "Telefon".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.Telefon =
                                                                                no6.InnerText.Trim
                                                                        Case "Email".ToUpper
                                                                            JK_Dokument.Naglowek.PLATNIK.Adres.Email =
                                                                                no6.InnerText.Trim

                                                                    End Select
                                                                Next

                                                            Case Else

                                                        End Select
                                                    Next


                                                Case "ODBIORCA".ToUpper

                                                    For Each no5 As XmlElement In no4
                                                        Select Case no5.Name.ToUpper
                                                            Case "KntID".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.KntID =
                                                                    CInt(no5.InnerText.Trim)
                                                            Case "Kod".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Kod = no5.InnerText.Trim
                                                            Case "Nip".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Nip = no5.InnerText.Trim
                                                            Case "Nazwa1".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Nazwa1 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa2".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Nazwa2 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa3".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Nazwa3 =
                                                                    no5.InnerText.Trim

                                                            Case "KontoBankowe".ToUpper
                                                                JK_Dokument.Naglowek.ODBIORCA.Adres.KontoBankowe =
                                                                    no5.InnerText.Trim

                                                            Case "Adres".ToUpper

                                                                For Each no6 As XmlElement In no5
                                                                    Select Case no6.Name.ToUpper
                                                                        Case "Ulica".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.Ulica =
                                                                                no6.InnerText.Trim
                                                                        Case "Miasto".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.Miasto =
                                                                                no6.InnerText.Trim
                                                                        Case "NrDomu".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.NrDomu =
                                                                                no6.InnerText.Trim
                                                                        Case "NrLokalu".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.NrLokalu =
                                                                                no6.InnerText.Trim
                                                                        Case "KodPocztowy".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.KodPocztowy =
                                                                                no6.InnerText.Trim
                                                                        Case "Telefon".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.Telefon =
                                                                                no6.InnerText.Trim
                                                                        Case "Email".ToUpper
                                                                            JK_Dokument.Naglowek.ODBIORCA.Adres.Email =
                                                                                no6.InnerText.Trim
                                                                    End Select
                                                                Next

                                                            Case Else

                                                        End Select
                                                    Next

                                                Case "SPRZEDAWCA".ToUpper

                                                    For Each no5 As XmlElement In no4
                                                        Select Case no5.Name.ToUpper
                                                            Case "KntID".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.KntID =
                                                                    CInt(no5.InnerText.Trim)
                                                            Case "Kod".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Kod = no5.InnerText.Trim
                                                            Case "Nip".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Nip = no5.InnerText.Trim
                                                            Case "Nazwa1".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Nazwa1 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa2".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Nazwa2 =
                                                                    no5.InnerText.Trim
                                                            Case "Nazwa3".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Nazwa3 =
                                                                    no5.InnerText.Trim

                                                            Case "KontoBankowe".ToUpper
                                                                JK_Dokument.Naglowek.SPRZEDAWCA.Adres.KontoBankowe =
                                                                    no5.InnerText.Trim

                                                            Case "Adres".ToUpper

                                                                For Each no6 As XmlElement In no5
                                                                    Select Case no6.Name.ToUpper
                                                                        Case "Ulica".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.Ulica =
                                                                                no6.InnerText.Trim
                                                                        Case "Miasto".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.Miasto =
                                                                                no6.InnerText.Trim
                                                                        Case "NrDomu".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.NrDomu =
                                                                                no6.InnerText.Trim
                                                                        Case "NrLokalu".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.NrLokalu =
                                                                                no6.InnerText.Trim
                                                                        Case "KodPocztowy".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.KodPocztowy =
                                                                                no6.InnerText.Trim
                                                                        Case "Telefon".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.Telefon =
                                                                                no6.InnerText.Trim
                                                                        Case "Email".ToUpper
                                                                            JK_Dokument.Naglowek.SPRZEDAWCA.Adres.Email =
                                                                                no6.InnerText.Trim
                                                                    End Select
                                                                Next

                                                            Case Else

                                                        End Select
                                                    Next

                                                Case "KWOTY".ToUpper

                                                    For Each no5 As XmlElement In no4

                                                        Select Case no5.Name.ToUpper
                                                            Case "RAZEM_NETTO".ToUpper
                                                                ' The dot is swapped for a comma before CDbl, which
                                                                ' parses with the current culture; where the comma
                                                                ' is the decimal separator, "1234.50" becomes
                                                                ' 1234.5.
                                                                JK_Dokument.Naglowek.RazemNetto =
                                                                    CDbl(no5.InnerText.Trim.Replace(".", ","))
                                                            Case "RAZEM_VAT".ToUpper
                                                                JK_Dokument.Naglowek.RazemVAT =
                                                                    CDbl(no5.InnerText.Trim.Replace(".", ","))
                                                            Case "RAZEM_BRUTTO".ToUpper
                                                                JK_Dokument.Naglowek.RazemBrutto =
                                                                    CDbl(no5.InnerText.Trim.Replace(".", ","))
                                                        End Select

                                                    Next


                                            End Select

                                        Next

                                    Case "POZYCJE".ToUpper

                                        For Each no4 As XmlElement In no3
                                            If no4.Name.ToUpper = "POZYCJA".ToUpper Then
                                                ' A fresh _Pozycja per POZYCJA keeps values from
                                                ' carrying over between positions; child elements
                                                ' that are missing leave their fields at defaults.
                                                Dim Pozycja As _Pozycja = New _Pozycja

                                                For Each no5 As XmlElement In no4

                                                    Select Case no5.Name.ToUpper

                                                        Case "TOWAR".ToUpper

                                                            For Each no6 As XmlElement In no5

                                                                Select Case no6.Name.ToUpper
                                                                    Case "KOD".ToUpper
                                                                        Pozycja.KodTowaru = no6.InnerText.Trim
                                                                    Case "NAZWA".ToUpper
                                                                        Pozycja.Nazwa = no6.InnerText.Trim
                                                                End Select

                                                            Next

                                                        Case "STAWKA_VAT".ToUpper

                                                            For Each no6 As XmlElement In no5

                                                                Select Case no6.Name.ToUpper
                                                                    Case "STAWKA".ToUpper
                                                                        Pozycja.StawkaVAT =
                                                                            CDbl(no6.InnerText.Trim.Replace(".", ","))
                                                                    Case "FLAGA".ToUpper
                                                                        Pozycja.StawkaVAT_FLAGA =
                                                                            CDbl(no6.InnerText.Trim.Replace(".", ","))
                                                                End Select

                                                            Next

                                                        Case "CENY".ToUpper

                                                            For Each no6 As XmlElement In no5

                                                                Select Case no6.Name.ToUpper
                                                                    Case "PO_RABACIE_PLN".ToUpper
                                                                        Pozycja.Cena =
                                                                            CDbl(no6.InnerText.Trim.Replace(".", ","))
                                                                End Select

                                                            Next

                                                        Case "ILOSC".ToUpper
                                                            ' Same dot-to-comma conversion as the totals, e.g.
                                                            ' "2.5" becomes 2.5 where the comma is the decimal
                                                            ' separator.
                                                            Pozycja.Ilosc = CDbl(no5.InnerText.Trim.Replace(".",
                                                                                                            ","))

                                                        Case "JM".ToUpper
                                                            ' An empty JM takes the default unit read in
                                                            ' Form1_Load; any other value is passed through
                                                            ' Zamien_JM.
                                                            If no5.InnerText.Trim = "" Then
                                                                Pozycja.JM = Domyslna_JM
                                                            Else
                                                                Pozycja.JM = Zamien_JM(no5.InnerText.Trim)
                                                            End If

                                                    End Select
                                                Next

                                                ' The position is added only after all its children
                                                ' are read, so a failure inside a position leaves it
                                                ' out, and the Catch then drops the rest of the
                                                ' document as well.
                                                JK_Dokument.DodajPozycje(Pozycja)


                                            End If
                                        Next

                                End Select

                            Next

                        Next

                    End If

                Next

                oo()

            Catch Exception As Exception

                JK_Progres_Ukryj(JK_Progres)

                JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd dekodowania danych pliku XML", Exception.Message,
                             "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1,
                             "", _Button_Ikona.Brak, Nothing)

                ' Resetting hands callers an empty document rather than a half-filled one;
                ' Button_Wczytaj_Folder_Click still stores it in that file's slot.
                JK_Dokument = New _Dokument()
            End Try


        Catch Exception As Exception


            JK_Progres_Ukryj(JK_Progres)

            JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd struktury XML", Exception.Message,
                         "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1,
                         "", _Button_Ikona.Brak, Nothing)

            JK_Dokument = New _Dokument()

        End Try


    End Sub

    ''' <summary>
    ''' Loads the driver CSV for Dodaj_KNT: writes a schema.ini that declares the file
    ''' semicolon-delimited, then queries only rows whose Woz is non-zero and lies in the
    ''' NumericUpDown range or in the list typed in TextBox1.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Czy_Import_Kierowcow = True

        Button_Zapisz.Text = "Rozpocznij import"

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        Dim _filter As String = "Plik CSV|*.csv"
        Dim _FN As String = "*.csv"

        OpenFileDialog1.Filter = _filter
        OpenFileDialog1.FileName = _FN
        OpenFileDialog1.ShowDialog()
        Refresh()

        If OpenFileDialog1.FileName = _FN Then

            Exit Sub
        End If

        JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

        Try


            ' The ACE text driver reads schema.ini from the file's folder, and the section named
            ' after the file sets the semicolon delimiter; FileMode.Create replaces any schema.ini
            ' already there, including sections for other files.
            Using fs As FileStream = New FileStream(
                OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini", FileMode.Create,
                FileAccess.Write)
                Using sw As StreamWriter = New StreamWriter(fs)
                    sw.WriteLine("[" & OpenFileDialog1.SafeFileName & "]")
                    sw.WriteLine("Format=Delimited(;)")

                    sw.Close()
                    sw.Dispose()
                End Using

                fs.Close()
                fs.Dispose()
            End Using

            ' CharacterSet=65001 reads the file as UTF-8; the folder is the Data Source and the
            ' file name is the table.
            Dim _connectionString As String =
                "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" &
                OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""" &
                "Text;HDR=Yes;IMEX=1;CharacterSet=65001"""

            ' Only entries that parse as integers are kept, rewritten from the parsed value, so
            ' "12, x, 07" yields 12 and 7 and no other text reaches the query.
            Dim _ListaWozow As New List(Of String)
            For Each _Woz As String In TextBox1.Text.Split(","c)
                Dim _Nr As Integer
                If Integer.TryParse(_Woz.Trim, _Nr) Then _ListaWozow.Add(_Nr.ToString)
            Next

            Dim _sqlCommandString As String =
                "SELECT " & IIf(_Czy_Wersja_Demo, " TOP  " & 10 & " ", "") & " * FROM [" &
                OpenFileDialog1.SafeFileName & "] where Woz <> 0 and ((Woz >= " & NumericUpDown1.Value & " and Woz<= " & NumericUpDown2.Value & ") or Woz in (" & JK_LastChar(String.Join(",", _ListaWozow), ",") & -99999 & ") )"
            Dim _Connection As New OleDbConnection(_connectionString)
            _Connection.Open()
            Dim _Command As OleDbCommand = New OleDbCommand(_sqlCommandString, _Connection)
            Dim _Adapter As New OleDbDataAdapter(_Command)

            _Adapter.Fill(_DataTable)

            _Adapter.Dispose()
            _Command.Dispose()
            _Connection.Close()
            _Connection.Dispose()

            Button_Zapisz.Enabled = True

            My.Application.DoEvents()

        Catch Exception As Exception

            JK_Progres_Ukryj(JK_Progres)

            JK_Komunikat(_Tlo.Bialy_Czerwona_Ramka, _Ikona.X, "Błąd", Exception.Message,
                            "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, Windows.Forms.DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)

            Button_Zapisz.Text = "Rozpocznij import"

        End Try

        JK_Progres_Ukryj(JK_Progres)

        ' Runs after failure too, so Button_Zapisz is enabled even when _DataTable stayed empty.
        Button_Zapisz.Enabled = True


    End Sub


    ''' <summary>
    ''' Creates or updates one contractor per _DataTable row whose wagon number is in range or
    ''' listed, then writes its 40 attributes, logging each step to the status list. It logs out,
    ''' logs in with a new CDN application object, creates a session per matching row and logs out
    ''' again at the end; licznik counts rows for the demo cap of 10.
    ''' </summary>
    Private Sub Dodaj_KNT(_od As Integer, _do As Integer)

        licznik = 0

        ' Any earlier login is closed first, so the login below, which receives
        ' TSCB_Wielofirmowosc, starts without a session.
        Wylogowanie(Nothing, False)

        If JK_CDN_Logowanie_OPT("KB;PK", TSCB_Wielofirmowosc, New CDNBase.ApplicationClass(), JK_OPT_Login, False,
                                Nothing, False) Then

            If _Czy_Wersja_Demo Then
                Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów.", False, "", False, False)
            End If


            Dim _Lista_K As String

            _Lista_K = TextBox1.Text

            Dim _Lista_Kolumna() As String = {}

            If _Lista_K.Trim <> "" Then
                ' Entries are only trimmed here and later compared as text with the wagon number
                ' without leading zeros, so wagon 7 matches "7" but not "07".
                _Lista_Kolumna = Array.ConvertAll(_Lista_K.Split(","), Function(_Woz) _Woz.Trim)
            End If

            For Each row As DataRow In _DataTable.Rows

                ' licznik counts every row, skipped ones included, so in demo mode the eleventh
                ' row stops the loop even when earlier rows were out of range.
                licznik += 1

                If _Czy_Wersja_Demo And licznik > 10 Then

                    Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów " &
                                           "(przeniesiono: " & licznik & " z 10) - więcej nie przeniosę!", False, "", False, False)

                    Exit For
                End If

                ' And binds tighter than Or, so a row passes when its number lies in _od.._do or
                ' appears in the TextBox1 list. Formatting to "0000" and converting back leaves
                ' the number unchanged, e.g. "0007" gives 7; a non-numeric first column throws
                ' here, before the per-row Try.
                If CInt(Format(CInt(row(0) & ""), "0000").ToString.Trim) >= _od And
                    CInt(Format(CInt((row(0) & "").ToString.Trim), "0000").ToString.Trim) <= _do Or
                    Array.IndexOf(_Lista_Kolumna, CInt(Format(CInt(row(0) & ""), "0000").ToString.Trim).ToString) > -1 Then

                    My.Application.DoEvents()

                    ' A session is created for each matching row, and the contractor's changes in
                    ' it are saved by JK_OPT_Sesja.Save.
                    JK_OPT_Sesja = JK_OPT_Login.CreateSession
                    Dim _KONT As CDNHeal.Kontrahent = New CDNHeal.KontrahentClass
                    ' The filter on the first Catch sends failures on a contractor with a non-zero
                    ' ID to the update-error message; every other exception, a failed lookup among
                    ' them, falls through to the second Catch, which adds the contractor.
                    Try

                        Form_Status_Dodaj_Opis(
                            "Szukam kontrahenta: " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                            (row(13) & "").ToString.Trim, False, "", False, False)
                        TSL_Status.Text = "Szukam kontrahenta: " & vbNewLine & Format(CInt(row(0) & ""),
                                                                                      "0000").ToString.Trim & "-" &
                                          (row(13) & "").ToString.Trim

                        ' The key is the wagon number padded to four digits, a hyphen and the
                        ' trimmed column 13 value, e.g. 7 and "123" give "0007-123"; apostrophes
                        ' are doubled for the filter, and an exception here counts as "not found".
                        _KONT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(
                            "Knt_Kod='" & (Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" & (row(13) & "").ToString.Trim).Replace("'", "''") & "'")

                        ' The name is column 1, a space and column 2, cut into 50-character
                        ' pieces: a 120-character name gives Nazwa1 characters 1–50, Nazwa2 51–100
                        ' and Nazwa3 101–120.
                        _KONT.Nazwa1 = Mid(row(1) & "" & " " & row(2) & "", 1, 50)
                        _KONT.Nazwa2 = Mid(row(1) & "" & " " & row(2) & "", 51, 50)
                        _KONT.Nazwa3 = Mid(row(1) & "" & " " & row(2) & "", 101, 50)

                        _KONT.Adres.Ulica = row(6) & ""
                        _KONT.Adres.KodPocztowyZKreska = row(7) & ""
                        _KONT.Adres.Miasto = row(8) & ""
                        _KONT.Telefon = row(4) & ""
                        _KONT.Telefon2 = row(5) & ""
                        _KONT.Email = row(16) & ""

                        ' The NIP is set only when it is non-empty after removing spaces and
                        ' hyphens and SprawdzNIP returns 1; otherwise, or if the check throws, it
                        ' is logged and the contractor is saved without it.
                        If (row(13) & "").ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then
                            Try
                                If _KONT.NumerNIP.SprawdzNIP("", (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                  "").
                                                                 Trim) = 1 Then
                                    _KONT.NipE = (row(13) & "").ToString.Replace(" ", "").Replace("-", "").Trim
                                Else
                                    Form_Status_Dodaj_Opis(
                                        "#CBłąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                   ""),
                                        False, "", False, False)
                                    TSL_Status.Text =
                                        "Błąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                  "")
                                End If
                            Catch ex As Exception
                                oo()
                                Form_Status_Dodaj_Opis(
                                    "#CBłąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                ""),
                                    False, "", False, False)
                                TSL_Status.Text =
                                    "Błąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-", "")
                            End Try

                        End If

                        ' Any non-empty value other than "0" at column index 46 sets the VAT flag
                        ' to 1; the log calls it field 47 because the index counts from zero.
                        _KONT.PodatekVAT = IIf(
                            (row(46) & "").ToString.Trim <> "0" And (row(46) & "").ToString.Trim <> "", 1, 0)

                        Form_Status_Dodaj_Opis(
                            "#NUstawiam znacznik Czynny VAT na :" & _KONT.PodatekVAT & "  wartość pola 47: >" &
                            (row(46) & "").ToString.Trim & "<", False, "", False, False)

                        _KONT.Opis = row(17) & ""

                        JK_OPT_Sesja.Save()
                        Form_Status_Dodaj_Opis(
                            "#ZZaktualizowano dane kontrahenta: " & Format(CInt(row(0) & ""), "0000").ToString.Trim &
                            "-" & (row(13) & "").ToString.Trim, False, "", False, False)
                        TSL_Status.Text = "Zaktualizowano dane kontrahenta: " & vbNewLine & Format(CInt(row(0) & ""),
                            "0000").
                            ToString.Trim & "-" & (row(13) & "").ToString.Trim

                    Catch ex As Exception When _KONT.ID <> 0

                        Form_Status_Dodaj_Opis(
                            "#CBłąd aktualizacji kontrahenta: " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                            (row(13) & "").ToString.Trim, False, "", False, False)
                        TSL_Status.Text = "Błąd aktualizacji kontrahenta: " & vbNewLine & Format(CInt(row(0) & ""),
                            "0000").ToString.Trim & "-" & (row(13) & "").ToString.Trim

                    Catch ex As Exception

                        Form_Status_Dodaj_Opis(
                            "#NDodaję kontrahenta: " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                            (row(13) & "").ToString.Trim, False, "", False, False)
                        TSL_Status.Text = "Dodaję kontrahenta: " & vbNewLine & Format(CInt(row(0) & ""),
                            "0000").ToString.Trim & "-" & (row(13) & "").ToString.Trim

                        ' The add branch repeats the field mapping of the update branch and
                        ' additionally sets the code and the payment form, which a found
                        ' contractor keeps unchanged.
                        _KONT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").AddNew()

                        ' Akronim receives the same string that the lookup searched as Knt_Kod.
                        _KONT.Akronim = Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" & (row(13) & "").ToString.
                            Trim

                        _KONT.Nazwa1 = Mid(row(1) & "" & " " & row(2) & "", 1, 50)
                        _KONT.Nazwa2 = Mid(row(1) & "" & " " & row(2) & "", 51, 50)
                        _KONT.Nazwa3 = Mid(row(1) & "" & " " & row(2) & "", 101, 50)

                        _KONT.Adres.Ulica = row(6) & ""
                        _KONT.Adres.KodPocztowyZKreska = row(7) & ""
                        _KONT.Adres.Miasto = row(8) & ""
                        _KONT.Telefon = row(4) & ""
                        _KONT.Telefon2 = row(5) & ""
                        _KONT.Email = row(16) & ""

                        ' The payment form is looked up by the name stored under "Nazwa formy
                        ' płatności", with apostrophes doubled; an exception here is raised inside
                        ' this Catch block and leaves Dodaj_KNT.
                        Dim _FPL As OP_KASBOLib.FormaPlatnosciClass = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item(" FPl_Nazwa = '" & Replace(_FplNazwa, "'", "''") & "' ")

                        _KONT.FPlID = _FPL.ID


                        If (row(13) & "").ToString.Replace(" ", "").Replace("-", "").Trim <> "" Then
                            Try
                                If _KONT.NumerNIP.SprawdzNIP("", (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                  "").
                                                                 Trim) = 1 Then
                                    _KONT.NipE = (row(13) & "").ToString.Replace(" ", "").Replace("-", "").Trim
                                Else
                                    Form_Status_Dodaj_Opis(
                                        "#CBłąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                   ""),
                                        False, "", False, False)
                                    TSL_Status.Text =
                                        "Błąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                  "")
                                End If
                            Catch exNip As Exception
                                oo()
                                Form_Status_Dodaj_Opis(
                                    "#CBłąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-",
                                                                                                                ""),
                                    False, "", False, False)
                                TSL_Status.Text =
                                    "Błąd importu NIP-u: " & (row(13) & "").ToString.Replace(" ", "").Replace("-", "")
                            End Try

                        End If

                        _KONT.PodatekVAT = IIf(
                            (row(46) & "").ToString.Trim <> "0" And (row(46) & "").ToString.Trim <> "", 1, 0)

                        Form_Status_Dodaj_Opis(
                            "#NUstawiam znacznik Czynny VAT na :" & _KONT.PodatekVAT & "  wartość pola 47: >" &
                            (row(46) & "").ToString.Trim & "<", False, "", False, False)

                        _KONT.Opis = row(17) & ""

                        JK_OPT_Sesja.Save()
                        Form_Status_Dodaj_Opis(
                            "#ZDodano kontrahenta: " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                            (row(13) & "").ToString.Trim, False, "", False, False)
                        TSL_Status.Text = "Dodano kontrahenta: " & vbNewLine & Format(CInt(row(0) & ""), "0000").
                            ToString.Trim & "-" & (row(13) & "").ToString.Trim

                    End Try


                    ' The 40 names serve both as attribute names and as CSV column names; they are
                    ' written whether the contractor was found, updated or added.
                    Dim _ListaKOD_ATRYBUTOW() As String =
                            {
                                "Woz",
                                "Nr boczny",
                                "Marka",
                                "Nr rej.",
                                "Kolor",
                                "Rok prod",
                                "Id xFirma",
                                "Flota",
                                "Kierowca firma Nazwa",
                                "Kierowca firma Adres",
                                "Kierowca firma Kod Pocztowy",
                                "Kierowca firma Miasto",
                                "Kierowca firma telefon",
                                "Kierowca firma e-mail",
                                "Kierowca licencja",
                                "Kierowca licencja wydana przez",
                                "Kierowca licencja ważna do",
                                "Kierowca o. lekarskie ważne do",
                                "Kierowca o. psychologiczne ważne do",
                                "Wóz firma Nazwa",
                                "Wóz firma Adres",
                                "Wóz firma Kod Pocztowy",
                                "Wóz firma Miasto",
                                "Wóz firma Nip",
                                "Wóz firma telefon",
                                "Wóz firma e-mail",
                                "Wóz licencja",
                                "Wóz licencja wydana przez",
                                "Wóz licencja ważna do",
                                "Wóz badanie tech ważne do",
                                "Kierowca Uwagi",
                                "Kierowca Data przyjęcia",
                                "Kierowca Data rozwiązania umowy",
                                "Kierowca A",
                                "Kierowca B",
                                "Kierowca C",
                                "Wóz Uwagi",
                                "Wóz A",
                                "Wóz B",
                                "Wóz C"
                            }

                    For Each z As String In _ListaKOD_ATRYBUTOW

                        Try

                            ' Id xFirma is also copied into the contractor's Pesel field before
                            ' its attribute is written.
                            If z = "Id xFirma" Then _KONT.Pesel = row(z.Replace(".", "#").ToString.Trim) & ""

                            Dim _Atrybut As CDNTwrb1.DefAtrybutClass
                            Dim _KNT_ATrybut As CDNTwrb1.KntAtrybutClass

                            'wyszukaj i dodaj do listy atrybutów kontrahenta jak nie ma
                            Try

                                ' The definition is found by code, then by name, and created as
                                ' type 2 with code and name set to the column name when neither
                                ' lookup succeeds; it is saved before its ID is used below.
                                _Atrybut = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(
                                    "DeA_Kod = '" & z & "' ")

                            Catch ex11 As Exception

                                Try


                                    _Atrybut = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").Item(
                                        "DeA_Nazwa = '" & z & "' ")

                                Catch ex As Exception

                                    _Atrybut = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").AddNew()
                                    _Atrybut.Typ = 2
                                    _Atrybut.Kod = z
                                    _Atrybut.Nazwa = z
                                    JK_OPT_Sesja.Save()

                                End Try

                            End Try

                            Try
                                ' The contractor's entry for this definition is looked up by
                                ' KnA_DeAId and added with that ID when the lookup throws.
                                _KNT_ATrybut = _KONT.Atrybuty.Item(" KnA_DeAId = " & _Atrybut.ID & " ")
                            Catch ex As Exception
                                _KNT_ATrybut = _KONT.Atrybuty.AddNew()
                                _KNT_ATrybut.DeAID = _Atrybut.ID
                            End Try

                            ' Dots become '#' to find the column, matching how the ACE driver
                            ' renames dots in header names, so "Nr rej." is read from column "Nr
                            ' rej#".
                            _KNT_ATrybut.Wartosc = row(z.Replace(".", "#").ToString.Trim) & ""

                            JK_OPT_Sesja.Save()

                            Form_Status_Dodaj_Opis(
                                "#NAkt.atrybut " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                                (row(13) & "").ToString.Trim & ": " & _Atrybut.Nazwa & " : " & _KNT_ATrybut.Wartosc,
                                False, "", False, False)
                            TSL_Status.Text = "Akt.atrybut " & Format(CInt(row(0) & ""), "0000").ToString.Trim & "-" &
                                              (row(13) & "").ToString.Trim & vbNewLine & _Atrybut.Nazwa & " : " &
                                              _KNT_ATrybut.Wartosc

                        Catch ex As Exception
                            oo()
                            ' A failure affects only this attribute; the loop continues with the
                            ' next name.
                            Form_Status_Dodaj_Opis("#CBłąd aktualizacji atrybut kontrahenta: " & z, False, "", False, False)
                            TSL_Status.Text = "Błąd aktualizacji atrybut kontrahenta: " & z
                        End Try

                        oo()

                    Next


                Else

                    ' Rows outside both the range and the list are only logged, yet they still
                    ' count toward licznik.
                    Form_Status_Dodaj_Opis(
                        "#SPomijam kontrahenta (poza zakresem importu): " & Format(CInt(row(0) & ""), "0000").ToString.
                            Trim & "-" & (row(13) & "").ToString.Trim, False, "", False, False)
                    TSL_Status.Text = "Pomijam kontrahenta (poza zakresem importu): " & vbNewLine & Format(
                        CInt(row(0) & ""), "0000").
                        ToString.Trim & "-" & (row(13) & "").ToString.Trim

                End If

            Next

        End If

        ' Logout runs even when the login failed and the row loop was skipped.
        Wylogowanie(Nothing, False)

        Form_Status_Dodaj_Opis("#ZZakończono import pliku.", False, "", False, False)

        ' The button stays disabled until one of the loaders enables it again.
        Button_Zapisz.Enabled = False

        TSL_Status.Text = "Koniec."

        oo()

    End Sub

End Class
