''' <summary>
''' Keeps the program's settings in the current user's registry, adds hover styling to buttons and
''' opens the SQL connection. Ustal_Connection reads the server values through Rejestr_Odczytaj,
''' decrypts the password with JK_Kr, and opens Connection_Baza, which JK_Module1's query helpers
''' share. On any failure it shows Form_Ustawienia with the error; that form writes back through
''' Rejestr_Zapisz before the next attempt. The two flags in Module_JK_Tabele decide which settings
''' rows appear and whether the Optima goods table must be reachable.
''' </summary>
Public Module JK_Rejestry
    Private Function Klucz() As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key or creates it, so reads never meet a missing key. The path
        ' includes Application.ProductName, so each program built on this library keeps its own
        ' settings.
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(ByVal _nazwa As String, ByVal _wartosc As Object)
        Using _k = Klucz()
            ' Every value is stored as a string through ToString, and a Nothing _wartosc throws.
            _k.SetValue(_nazwa, _wartosc.ToString)
        End Using
    End Sub

    ' A missing value gives its default from DGV_Par_Dodatkowe, else "".
    Public Function Rejestr_Odczytaj(ByVal _nazwa As String) As String
        Using _k = Klucz()
            Dim _w = _k.GetValue(_nazwa)
            ' A value that is present but empty returns "" without looking at the defaults.
            If _w IsNot Nothing Then Return _w.ToString
        End Using
        For Each _p As String() In DGV_Par_Dodatkowe
            If _p(0) = _nazwa Then Return _p(1)
        Next
        Return ""
    End Function

    Public Function Rejestr_Czy_jest(ByVal _nazwa As String) As Boolean
        Using _k = Klucz()
            ' This is True for a stored value even when it is empty; defaults from
            ' DGV_Par_Dodatkowe do not count.
            Return _k.GetValue(_nazwa) IsNot Nothing
        End Using
    End Function

    Public Function Rejestr_Odczytaj_Sciezka_Optima() As String
        Return Rejestr_Odczytaj("Sciezka_Optima")
    End Function
End Module

Public Module JK_Funkcje_Graficzne
    ' Hovered buttons turn Flat, so the FlatAppearance border set in the designer shows.
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal _c As Control)
        ' The method recurses into every child, so buttons inside panels and group boxes get the
        ' handlers too. Calling it twice on the same controls adds the handlers twice.
        For Each _k As Control In _c.Controls
            If TypeOf _k Is Button Then
                AddHandler _k.MouseEnter, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Flat
                AddHandler _k.MouseLeave, Sub(s, e) CType(s, Button).FlatStyle = FlatStyle.Standard
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(_k)
        Next
    End Sub
End Module

Public Module Module_JK_Tabele
    ''' <summary>
    ''' When set, Form_Ustawienia also lists the Optima operator, password and path rows.
    ''' </summary>
    Public _Wspolpraca_Z_Optima As Boolean = False
    ''' <summary>
    ''' When set, a connection counts as working only if CDN.Towary can be queried.
    ''' </summary>
    Public _Sprawdzac_Wersje As Boolean = False

    ' Opens Connection_Baza from the registry; on failure asks for the settings until it works or the user cancels.
    Public Sub Ustal_Connection(ByVal _form As Form)
        Do
            Try
                ' Throwing here sends an empty server name straight to the settings dialog,
                ' without a connection attempt.
                If Rejestr_Odczytaj("Serwer_Nazwa") = "" Then Throw New Exception("Brak ustawień połączenia z serwerem SQL.")
                Dim _cs As New SqlClient.SqlConnectionStringBuilder With {
                    .DataSource = Rejestr_Odczytaj("Serwer_Nazwa"), .InitialCatalog = Rejestr_Odczytaj("Serwer_Baza_Akronim"),
                    .UserID = Rejestr_Odczytaj("Serwer_Uzytkownik"), .Password = JK_Kr(Rejestr_Odczytaj("Serwer_Haslo"), False, "")}
                Connection_Baza = New SqlClient.SqlConnection(_cs.ConnectionString)
                Connection_Baza.Open()
                ' A database without the CDN tables is not an Optima company: this throws there.
                If _Sprawdzac_Wersje Then Tabela_WykonajPolecenie_Scalar("SELECT COUNT(*) FROM CDN.Towary", False)
                ' Tag records the outcome for the caller: True once connected, and False when the
                ' user cancels the dialog.
                _form.Tag = True
                Return
            Catch ex As Exception
                ' The failed connection is closed; each pass builds a new SqlConnection from the
                ' values read again.
                If Connection_Baza IsNot Nothing Then Connection_Baza.Close()
                ' The dialog is shown without an owner. After OK, the values it has just saved are
                ' read again at the top of the loop.
                If New Form_Ustawienia(ex.Message).ShowDialog <> DialogResult.OK Then
                    _form.Tag = False
                    Return
                End If
            End Try
        Loop
    End Sub
End Module
