Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts the main window as the program does, over a copy of the sample company
''' databases, with the demo counter at 0 (the user's counter is put back afterwards).
''' </summary>
Public MustInherit Class Pomocnik
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "jk_testy_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _Licznik As Object = Registry.CurrentUser.CreateSubKey("Software\JK\Wspolne").GetValue("HA_XML")
    Protected Forma As Form1

    Protected Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "Firmy"))
        For Each _Plik In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Firmy"))
            File.Copy(_Plik, Path.Combine(Folder, "Firmy", Path.GetFileName(_Plik)))
        Next
        Rejestr_Zapisz("Serwer", Path.Combine(Folder, "Firmy"), False)
        Rejestr_Zapisz("HA_XML", 0, True)
        licznik = 0
        Start()
    End Sub

    ''' <summary>Opens the main window as the program creates it (its default instance).</summary>
    Protected Sub Start()
        Global.JK_Import_HA_XML.My.MyProject.Forms.Form1 = Nothing
        Forma = Global.JK_Import_HA_XML.My.MyProject.Forms.Form1
        Forma.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Global.JK_Import_HA_XML.My.MyProject.Forms.Form1 = Nothing
        _Form_Status?.Close()
        Using _Klucz = Registry.CurrentUser.CreateSubKey("Software\JK\Wspolne")
            If _Licznik Is Nothing Then _Klucz.DeleteValue("HA_XML", False) Else _Klucz.SetValue("HA_XML", _Licznik)
        End Using
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Runs the action as a user would: a file dialog gets the path typed into "File name" and Open,
    ''' a folder dialog OK, a message OK. Returns each message as title|text.
    ''' </summary>
    Protected Function JakUzytkownik(_Dzialanie As Action, Optional _Plik As String = "") As List(Of String)
        Dim _Komunikaty As New List(Of String)
        Using _Zegar As New Timer With {.Interval = 50}
            AddHandler _Zegar.Tick,
                Sub()
                    Dim _Okno = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                    If _Okno Is Nothing Then Return
                    Dim _Nazwa = _Okno.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                    If _Nazwa IsNot Nothing Then
                        _Nazwa.Text = _Plik
                    ElseIf Not _Okno.GetType().FullName.Contains("CommonDialog") Then
                        _Komunikaty.Add(_Okno.Text & "|" & _Okno.Controls.OfType(Of Label).First().Text)
                    End If
                    _Okno.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "OK").PerformClick()
                End Sub
            _Zegar.Start()
            _Dzialanie()
        End Using
        Return _Komunikaty
    End Function

    ''' <summary>An HA document as the XML files hold it.</summary>
    Protected Shared Function Dokument(_Numer As String, Optional _Platnik As String = "KNT1", Optional _Typ As Integer = 302,
                                       Optional _Umowa As String = "", Optional _Konto As String = "", Optional _Data As String = "2026-03-15") As String
        Return $"<?xml version=""1.0"" encoding=""utf-8""?>
<DOKUMENTY><DOKUMENT><NAGLOWEK>
<TYP_DOKUMENTU>{_Typ}</TYP_DOKUMENTU><RODZAJ_DOKUMENTU>{_Typ}000</RODZAJ_DOKUMENTU><NUMER_PELNY>{_Numer}</NUMER_PELNY>
<DATA_WYSTAWIENIA>{_Data}</DATA_WYSTAWIENIA><DATA_OPERACJI>2026-03-14</DATA_OPERACJI><DATA_DOKUMENTU>{_Data}</DATA_DOKUMENTU>
<FormaPlatnosci>przelew</FormaPlatnosci><Termin>2026-03-29</Termin><Umowa_Zamowienie>{_Umowa}</Umowa_Zamowienie>
<PLATNIK><Kod>{_Platnik}</Kod><Nip>5260001246</Nip><Nazwa1>Hurtownia {_Platnik}</Nazwa1><KontoBankowe>{_Konto}</KontoBankowe>
<Adres><Ulica>Długa</Ulica><NrDomu>5</NrDomu><KodPocztowy>00-950</KodPocztowy><Miasto>Warszawa</Miasto><Telefon>221234567</Telefon><Email>biuro@example.com</Email></Adres></PLATNIK>
<ODBIORCA><Kod>ODB1</Kod><Nazwa1>Sklep Odbiorca</Nazwa1><Adres><Miasto>Kraków</Miasto></Adres></ODBIORCA>
<KWOTY><RAZEM_NETTO>25.00</RAZEM_NETTO><RAZEM_VAT>4.70</RAZEM_VAT><RAZEM_BRUTTO>29.70</RAZEM_BRUTTO></KWOTY>
</NAGLOWEK><POZYCJE>
<POZYCJA><TOWAR><KOD>TWR1</KOD><NAZWA>Mleko</NAZWA></TOWAR><STAWKA_VAT><STAWKA>23.00</STAWKA><FLAGA>2</FLAGA></STAWKA_VAT><CENY><PO_RABACIE_PLN>4.00</PO_RABACIE_PLN></CENY><ILOSC>2.5</ILOSC><JM>pce</JM></POZYCJA>
<POZYCJA><TOWAR><KOD>TWR2</KOD><NAZWA>Chleb</NAZWA></TOWAR><STAWKA_VAT><STAWKA>8</STAWKA><FLAGA>2</FLAGA></STAWKA_VAT><CENY><PO_RABACIE_PLN>5</PO_RABACIE_PLN></CENY><ILOSC>3</ILOSC><JM></JM></POZYCJA>
</POZYCJE></DOKUMENT></DOKUMENTY>"
    End Function

    ''' <summary>Reads the file into the program (W400PL) and imports it as "Rozpocznij import" does.</summary>
    Protected Sub Importuj(_Xml As String)
        Forma.W400PL(_Xml)
        Zapisz_PLIK(False)
    End Sub

    ''' <summary>The rows of a table of the company database as saved.</summary>
    Protected Function Wiersze(_Tabela As String, Optional _Filtr As String = "", Optional _Firma As String = "ALFA_Demo") As DataRow()
        Dim _Dane As New DataSet
        _Dane.ReadXml(Path.Combine(Folder, "Firmy", _Firma & ".xml"), XmlReadMode.ReadSchema)
        Return _Dane.Tables(_Tabela).Select(_Filtr)
    End Function

    Protected ReadOnly Property Status As RichTextBox
        Get
            Return _Form_Status.Controls.OfType(Of RichTextBox).First()
        End Get
    End Property
End Class
