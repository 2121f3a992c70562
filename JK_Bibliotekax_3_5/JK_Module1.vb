Imports System.Security.Cryptography
Imports System.Text

Public Module JK_Module1
    ''' <summary>
    ''' Each item is a String() of a name and a default value at index 0 and 1. Form_Ustawienia adds
    ''' the names as rows, and Rejestr_Odczytaj returns the default when the registry has no value.
    ''' </summary>
    Public DGV_Par_Dodatkowe As New ArrayList
    ''' <summary>
    ''' This connection is shared by the query helpers below and opened by Ustal_Connection; they
    ''' use it without opening it.
    ''' </summary>
    Public Connection_Baza As SqlClient.SqlConnection
    Public _Licencja_Wersja As String = ""
    Public _Licencja_WersjaNr As Integer = 0

    Private Const _Klucz_Wlasny As String = "JK_Bibliotekax_3_5#Kr"
    ' Only the public half: licence keys can be checked here, never made.
    Private Const _Klucz_Licencji As String = "<RSAKeyValue><Modulus>svS+mJ9nKrwZrCUhpolJKVRKIVpHgfIoXhYXEeOnC6YUebiCDL4BS1MeM4v6dvvBR/Z0qK/e7gOHy4Fj9KGTBbyPuY/xSGIHMtm+O4KKBFYkzI2MdWWypf2cf3v0h34YuKxDCOoXE1VKSWG8xYgSuCXpvRk1VWpEU4C2OYE1LVk=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    ' Licence "<nr>|<name>|<Base64 RSA-SHA256 signature of '<nr>|<name>'>", read once; anything else is the demo.
    Public Function JK_Czy_Demo() As Boolean
        ' The check runs once per process. "DEMO" is set first, so a failed check is not repeated,
        ' and later calls only look at _Licencja_WersjaNr.
        If _Licencja_Wersja = "" Then
            _Licencja_Wersja = "DEMO"
            _Licencja_WersjaNr = 0
            Try
                Dim _cz() As String = JK_Rejestry.Rejestr_Odczytaj("Licencja").Split("|"c)
                Using _rsa As New RSACryptoServiceProvider
                    _rsa.FromXmlString(_Klucz_Licencji)
                    ' For example, a verified "3|Firma|<signature>" gives number 3 and name
                    ' "Firma". A missing value, a wrong part count, bad Base64 or a signature that
                    ' does not verify all leave the demo values, because any exception is
                    ' swallowed.
                    If _cz.Length = 3 AndAlso _rsa.VerifyData(Encoding.UTF8.GetBytes(_cz(0) & "|" & _cz(1)), SHA256.Create, Convert.FromBase64String(_cz(2))) Then
                        _Licencja_WersjaNr = CInt(_cz(0))
                        _Licencja_Wersja = _cz(1)
                    End If
                End Using
            Catch ex As Exception
            End Try
        End If
        ' Only a positive number counts as a licence, so even a signed number 0 gives the demo.
        If _Licencja_WersjaNr > 0 Then Return False
        Dim _f As New Form With {.Text = "Wersja demonstracyjna", .Size = New Size(360, 120), .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}
        _f.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .Text = "Program działa w wersji demonstracyjnej: importuje najwyżej 200 towarów."})
        ' Each call in demo mode shows another non-modal notice and returns without waiting for
        ' it.
        _f.Show()
        Return True
    End Function

    ' AES, key = SHA-256 of the given key (or the library's own when ""), random IV before the data, Base64.
    Public Function JK_Kr(ByVal _tekst As String, ByVal _szyfruj As Boolean, ByVal _klucz As String) As String
        Using _aes As Aes = Aes.Create, _sha As SHA256 = SHA256.Create
            ' Hashing makes any key text 32 bytes long, so AES runs with a 256-bit key.
            _aes.Key = _sha.ComputeHash(Encoding.UTF8.GetBytes(IIf(_klucz = "", _Klucz_Wlasny, _klucz)))
            Try
                If _szyfruj Then
                    Dim _d() As Byte = Encoding.UTF8.GetBytes(_tekst)
                    Dim _w() As Byte = _aes.CreateEncryptor.TransformFinalBlock(_d, 0, _d.Length)
                    ' Output is the 16-byte IV followed by the ciphertext: "abc" pads to one
                    ' 16-byte block, giving 32 bytes and 44 Base64 characters.
                    Return Convert.ToBase64String(_aes.IV.Concat(_w).ToArray)
                End If
                Dim _b() As Byte = Convert.FromBase64String(_tekst)
                ' The IV is taken back from the first 16 bytes. Bad Base64, input that is too
                ' short or a wrong key all end in the Catch, so even an empty string comes back as
                ' "".
                _aes.IV = _b.Take(16).ToArray
                Return Encoding.UTF8.GetString(_aes.CreateDecryptor.TransformFinalBlock(_b, 16, _b.Length - 16))
            Catch ex As Exception
                Return ""
            End Try
        End Using
    End Function

    Public Function JK_LastChar(ByVal _tekst As String, ByVal _znak As String) As String
        ' _znak is appended only when it is missing: ("C:\Dane", "\") gives "C:\Dane\", and
        ' "C:\Dane\" stays as it is.
        Return IIf(_tekst.EndsWith(_znak), _tekst, _tekst & _znak)
    End Function

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ' _flaga: passed by callers, has no effect.
    Public Function Tabela_WykonajPolecenie_Scalar(ByVal _sql As String, ByVal _flaga As Boolean) As Object
        ' Connection_Baza must already be open; nothing here opens it.
        Return New SqlClient.SqlCommand(_sql, Connection_Baza).ExecuteScalar()
    End Function

    Public Function Tabela_Select(ByVal _kolumny As String, ByVal _tabela As String, ByVal _warunek As String, ByVal _kolejnosc As String, ByVal _flaga As Boolean) As DataTable
        ' The parts are joined as raw text, so each one must be valid SQL, and an empty _warunek
        ' or _kolejnosc drops its clause. For example, ("*", "CDN.Towary", "Twr_Kod='A'", "")
        ' gives "SELECT * FROM CDN.Towary WHERE Twr_Kod='A'".
        Dim _sql As String = "SELECT " & _kolumny & " FROM " & _tabela
        If _warunek <> "" Then _sql &= " WHERE " & _warunek
        If _kolejnosc <> "" Then _sql &= " ORDER BY " & _kolejnosc
        Dim _dt As New DataTable
        Using _da As New SqlClient.SqlDataAdapter(_sql, Connection_Baza)
            _da.Fill(_dt)
        End Using
        Return _dt
    End Function

    Public Sub JK_Progres_Pokaz_Center_Form(ByVal _form As Form, ByVal _progres As JK_Progres)
        ' The panel is centred on _form by integer halves: an 800 x 600 form at (100, 100) puts
        ' the 220 x 70 panel at (390, 365).
        _progres.Location = New Point(_form.Left + (_form.Width - _progres.Width) \ 2, _form.Top + (_form.Height - _progres.Height) \ 2)
        _progres.Show()
        ' Refresh paints the panel at once, so it shows even when the UI thread stays busy right
        ' after.
        _progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal _progres As JK_Progres)
        _progres.Hide()
    End Sub
End Module
