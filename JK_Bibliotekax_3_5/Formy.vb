' Base of the program's windows: the "Opcje" button, the log and photo shrinking.
Public Class Form_Pusta
    Inherits Form
    Protected WithEvents _Form_Opcje As New Button With {.Text = "Opcje", .Size = New Size(50, 23)}

    Public Sub New()
        Controls.Add(_Form_Opcje)
    End Sub

    Private Sub Form_Pusta_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Derived forms add their own controls after this base constructor has run, so on Load the
        ' button is brought to the front to stay visible over them.
        _Form_Opcje.BringToFront()
    End Sub

    ' New settings take effect at once: the connection is opened again.
    Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
        ' Cancel leaves the current connection as it is. After OK, Ustal_Connection may show the
        ' settings dialog again if the new values fail, and it records the outcome in this form's
        ' Tag.
        If New Form_Ustawienia().ShowDialog(Me) = DialogResult.OK Then Ustal_Connection(Me)
    End Sub

    ' The derived form holds "Public Form_Status As Form_Status"; it opens below this form.
    Public Sub dodajopis(ByVal _tekst As String)
        ' The member is reached by late binding through Object, so a derived form without a public
        ' Form_Status member fails here at run time, and a field left Nothing fails on the next
        ' line.
        Dim _s As Form_Status = CType(Me, Object).Form_Status
        ' The window is placed only while hidden, so a log window the user has moved keeps its
        ' place. When shown again after being hidden, it sits against this form's lower-left
        ' corner.
        If Not _s.Visible Then _s.Location = New Point(Left, Bottom)
        _s.dodajopis(_tekst)
    End Sub

    ' Writes _folder & "_" & _nazwa: re-encoded in its own format, shrunk step by step by _procent % of the
    ' original dimensions until it takes at most _cel bytes (or is 1 x 1).
    Public Sub JK_Kompresuj_Zdjecie(ByVal _folder As String, ByVal _nazwa As String, ByVal _wielkosc As Integer, ByVal _cel As Integer, ByVal _procent As Integer)
        ' The whole file is read into memory first so the image is decoded from a MemoryStream and
        ' the source file is not held open. Image.FromStream needs its stream for the image's
        ' lifetime, which is why _ms0 lives as long as _org.
        Dim _dane() As Byte
        Using _fs As New IO.FileStream(_folder & _nazwa, IO.FileMode.Open, IO.FileAccess.Read)
            ' An empty file gives a zero-length array, and Image.FromStream then throws.
            ReDim _dane(_fs.Length - 1)
            _fs.Read(_dane, 0, _dane.Length)
        End Using
        Using _ms0 As New IO.MemoryStream(_dane), _org As Image = Image.FromStream(_ms0)
            Dim _skala As Double = 1
            Do
                ' With _procent 10 the scale goes 1, 0.9, 0.8 and so on, so a 2000 x 1500 photo is
                ' tried at 2000 x 1500, then 1800 x 1350, then 1600 x 1200. Each side is at least
                ' 1, so a scale at or below zero yields 1 x 1 and ends the loop.
                Dim _w As Integer = Math.Max(1, CInt(_org.Width * _skala)), _h As Integer = Math.Max(1, CInt(_org.Height * _skala))
                Using _bmp As New Bitmap(_org, _w, _h), _ms As New IO.MemoryStream
                    ' RawFormat keeps the original's encoding, so a JPEG stays JPEG. The first
                    ' pass at scale 1 already re-encodes, so even a file that is already under
                    ' _cel is rewritten.
                    _bmp.Save(_ms, _org.RawFormat)
                    _dane = _ms.ToArray
                End Using
                If _dane.Length <= _cel OrElse (_w = 1 AndAlso _h = 1) Then Exit Do
                ' _procent must be positive: at 0 the scale never changes, so a first result above
                ' _cel repeats forever.
                _skala -= _procent / 100
            Loop
        End Using
        ' The result is written beside the source with "_" before its name: folder "C:\Zdj\" and
        ' "a.jpg" give "C:\Zdj\_a.jpg". _folder must end with a separator, because both paths are
        ' plain concatenations; JK_LastChar can add one.
        Using _fs As New IO.FileStream(_folder & "_" & _nazwa, IO.FileMode.Create)
            _fs.Write(_dane, 0, _dane.Length)
        End Using
    End Sub
End Class

' The log: "#C" lines red (errors), "#P" lines blue (notices), without the prefix.
Public Class Form_Status
    Inherits Form
    Private _rtb As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White}

    Public Sub New()
        Text = "Status"
        ' A manual start position lets Form_Pusta.dodajopis place the window through Location
        ' before its first Show.
        StartPosition = FormStartPosition.Manual
        Size = New Size(600, 300)
        Controls.Add(_rtb)
    End Sub

    Public Sub dodajopis(ByVal _tekst As String)
        Dim _kolor As Color = Color.Black
        ' Only these two exact prefixes are stripped: "#Cbłąd" shows "błąd" in red, while any
        ' other text keeps every character and stays black.
        If _tekst.StartsWith("#C") Then _kolor = Color.Red
        If _tekst.StartsWith("#P") Then _kolor = Color.Blue
        If _kolor <> Color.Black Then _tekst = _tekst.Substring(2)
        If Not Visible Then Show()
        Dim _start As Integer = _rtb.TextLength
        _rtb.AppendText(_tekst & vbLf)
        ' Only the appended text is coloured, starting at the old end and leaving out the trailing
        ' line feed. The caret then moves to the end so the scroll follows the last line.
        _rtb.Select(_start, _tekst.Length)
        _rtb.SelectionColor = _kolor
        _rtb.Select(_rtb.TextLength, 0)
        _rtb.ScrollToCaret()
        ' Refresh repaints at once, so lines appear even while the caller keeps the UI thread
        ' busy.
        Refresh()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' A close by the user only hides the window, keeping its text and its instance so the
        ' owner's Form_Status reference stays usable. Closes for other reasons, such as the
        ' application exiting, go ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' The panel does no work of its own: JK_Progres_Pokaz_Center_Form sets its Location, which Manual
''' start position keeps, and shows it, and JK_Progres_Ukryj hides it.
''' </summary>
Public Class JK_Progres
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        Size = New Size(220, 70)
        Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)})
    End Sub
End Class

' Settings: registry value name | value; OK saves every row (passwords through JK_Kr).
Friend Class Form_Ustawienia
    Inherits Form
    Private _dgv As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    ''' <summary>
    ''' When _blad is not empty it is shown in red above the grid; Ustal_Connection passes the
    ''' connection error message here.
    ''' </summary>
    Public Sub New(Optional ByVal _blad As String = "")
        Text = "Ustawienia"
        Size = New Size(520, 340)
        StartPosition = FormStartPosition.CenterScreen
        _dgv.Columns.Add("Nazwa", "Nazwa")
        _dgv.Columns.Add("Wartosc", "Wartość")
        _dgv.Columns(0).ReadOnly = True
        ' The rows are the four server values, then the three Optima values only when
        ' _Wspolpraca_Z_Optima is set, then the name at index 0 of each extra parameter. A name in
        ' two of these lists appears, and is saved, twice.
        Dim _nazwy As New List(Of String) From {"Serwer_Nazwa", "Serwer_Baza_Akronim", "Serwer_Uzytkownik", "Serwer_Haslo"}
        If _Wspolpraca_Z_Optima Then _nazwy.AddRange({"Nakladka_Operator", "Nakladka_Haslo", "Sciezka_Optima"})
        For Each _p As String() In DGV_Par_Dodatkowe
            _nazwy.Add(_p(0))
        Next
        For Each _n In _nazwy
            ' Values ending in _Haslo are decrypted with the library's own key, and one that fails
            ' to decrypt shows as an empty cell. Missing values show their default through
            ' Rejestr_Odczytaj.
            _dgv.Rows.Add(_n, IIf(_n.EndsWith("_Haslo"), JK_Kr(Rejestr_Odczytaj(_n), False, ""), Rejestr_Odczytaj(_n)))
        Next
        Dim _ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim _anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel}
        ' Zapisz runs on the OK click, before ShowDialog returns DialogResult.OK, so the caller
        ' reads a registry that has already been written.
        AddHandler _ok.Click, AddressOf Zapisz
        Dim _panel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
        _panel.Controls.AddRange({_anuluj, _ok})
        Controls.AddRange({_dgv, _panel, New Label With {.Dock = DockStyle.Top, .Height = 40, .ForeColor = Color.Red, .Text = _blad, .Visible = _blad <> ""}})
        AcceptButton = _ok
        CancelButton = _anuluj
    End Sub

    Private Sub Zapisz(sender As Object, e As EventArgs)
        ' EndEdit commits a cell that is still being edited; without it, the value typed last
        ' would not be saved.
        _dgv.EndEdit()
        For Each _r As DataGridViewRow In _dgv.Rows
            ' Concatenating with "" turns an empty cell's Nothing into "".
            Dim _w As String = "" & _r.Cells(1).Value
            ' Every row is written, unchanged ones too. Passwords get a fresh random IV each time,
            ' so their stored text changes on every save.
            Rejestr_Zapisz(_r.Cells(0).Value, IIf(_r.Cells(0).Value.EndsWith("_Haslo"), JK_Kr(_w, True, ""), _w))
        Next
    End Sub
End Class
