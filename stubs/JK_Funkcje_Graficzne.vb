' Stand-in for the maker's library JK_Bibliotekax_4: the message window, the "please wait" window
' and the status window.
Namespace JK_Bibliotekax_4

    Public Module JK_Funkcje_Graficzne
        Public Enum _Tlo
            Bialy_Czerwona_Ramka
        End Enum
        Public Enum _Ikona
            X
        End Enum
        Public Enum _Button_Ikona
            Brak
            OK
        End Enum

        ''' <summary>A modal message: the title, the text ("|" breaks a line) and an OK button.</summary>
        Public Function JK_Komunikat(_Tlo As _Tlo, _Ikona As _Ikona, _Tytul As String, _Tresc As String, _Przycisk1 As String, _Przycisk1_Ikona As _Button_Ikona,
                                     _Przycisk2 As String, _Przycisk2_Ikona As _Button_Ikona, _Modalny As Boolean, _Szerokosc As Integer, _Domyslny As DialogResult,
                                     _Wysokosc As Integer, _Przycisk3 As String, _Przycisk3_Ikona As _Button_Ikona, _Rodzic As Form) As DialogResult
            Using _Okno As New Form With {.Text = _Tytul, .BackColor = Color.White, .Size = New Size(420, 220), .StartPosition = FormStartPosition.CenterScreen}
                Dim _OK As New Button With {.Text = If(_Przycisk1 = "", "OK", _Przycisk1), .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                _Okno.Controls.Add(New Label With {.Text = _Tresc.Replace("|", vbCrLf), .Dock = DockStyle.Fill, .ForeColor = Color.DarkRed})
                _Okno.Controls.Add(_OK)
                _Okno.AcceptButton = _OK
                Return _Okno.ShowDialog(_Rodzic)
            End Using
        End Function

        Public Sub JK_Progres_Pokaz_Center_Form(_Form As Form, _Progres As JK_Progress)
            _Progres.Location = New Point(_Form.Left + (_Form.Width - _Progres.Width) \ 2, _Form.Top + (_Form.Height - _Progres.Height) \ 2)
            _Progres.Show()
            _Progres.Refresh()
        End Sub

        Public Sub JK_Progres_Ukryj(_Progres As JK_Progress)
            _Progres.Hide()
        End Sub
    End Module

    ''' <summary>A small "please wait" window.</summary>
    Public Class JK_Progress
        Inherits Form
        Public Sub New()
            Text = "Proszę czekać..."
            Size = New Size(240, 60)
            StartPosition = FormStartPosition.Manual
            ShowInTaskbar = False
        End Sub
    End Class

    Public Module Module_Form_Status
        ''' <summary>The status window shown beside the main form.</summary>
        Public _Form_Status As Form
        Private _Opis As RichTextBox
        Private ReadOnly _Kolory As New Dictionary(Of String, Color) From {
            {"#C", Color.Red}, {"#Z", Color.Green}, {"#N", Color.Blue}, {"#S", Color.Gray}, {"#P", Color.Orange}}

        ''' <summary>Appends a line; a leading #C/#Z/#N/#S/#P picks its colour and is not shown.</summary>
        Public Sub Form_Status_Dodaj_Opis(_Tekst As String, _b1 As Boolean, _s As String, _b2 As Boolean, _b3 As Boolean)
            If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then
                _Form_Status = New Form With {.Text = "Status", .Size = New Size(520, 526), .StartPosition = FormStartPosition.Manual}
                _Opis = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White}
                _Form_Status.Controls.Add(_Opis)
                Dim _Glowny = Application.OpenForms.OfType(Of Form_Pusta).FirstOrDefault()
                If _Glowny IsNot Nothing Then _Form_Status.Location = New Point(_Glowny.Right, _Glowny.Top)
                _Form_Status.Show()
            End If
            Dim _Kolor = Color.Black
            If _Tekst.Length >= 2 AndAlso _Kolory.TryGetValue(_Tekst.Substring(0, 2), _Kolor) Then _Tekst = _Tekst.Substring(2)
            _Opis.SelectionStart = _Opis.TextLength
            _Opis.SelectionColor = _Kolor
            _Opis.AppendText(_Tekst & vbLf)
            _Form_Status.Refresh()
        End Sub
    End Module

End Namespace
