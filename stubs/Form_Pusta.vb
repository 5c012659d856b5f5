' Stand-in for the maker's library JK_Bibliotekax_4: the base form with the top strip (company
' selector and options button), the bottom status strip and the options panel.
Namespace JK_Bibliotekax_4
    Public Class Form_Pusta
        Inherits Form

        Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
        Public TSCB_Wielofirmowosc As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        Public TSB_Opcje As New ToolStripButton("Opcje")
        Public SS_Dolny As New StatusStrip
        Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
        ''' <summary>The options panel: the additional parameters as a name/value grid saved to the registry.</summary>
        Public _Form_Opcje As New Panel With {.Size = New Size(320, 200), .Visible = False, .BorderStyle = BorderStyle.FixedSingle}
        Private ReadOnly _Parametry As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}

        Public Sub New()
            SS_Gorny.Items.AddRange({TSCB_Wielofirmowosc, TSB_Opcje})
            SS_Dolny.Items.Add(TSL_Status)
            _Parametry.Columns.Add("Parametr", "Parametr")
            _Parametry.Columns.Add("Wartosc", "Wartość")
            _Parametry.Columns(0).ReadOnly = True
            _Parametry.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            _Form_Opcje.Controls.Add(_Parametry)
            Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
            AddHandler TSB_Opcje.Click, AddressOf Opcje_Click
            AddHandler _Parametry.CellValueChanged, AddressOf Parametr_Zmieniony
        End Sub

        Private Sub Opcje_Click(sender As Object, e As EventArgs)
            If Not _Form_Opcje.Visible Then
                _Parametry.Rows.Clear()
                For Each _Nazwa In MyApp_Par_Dodatkowe.Nazwy
                    _Parametry.Rows.Add(_Nazwa, Rejestr_Odczytaj(_Nazwa, False))
                Next
                _Form_Opcje.BringToFront()
            End If
            _Form_Opcje.Visible = Not _Form_Opcje.Visible
        End Sub

        Private Sub Parametr_Zmieniony(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 Then Return
            Dim _Wiersz = _Parametry.Rows(e.RowIndex)
            Rejestr_Zapisz(_Wiersz.Cells(0).Value, _Wiersz.Cells(1).Value, False)
        End Sub
    End Class
End Namespace
