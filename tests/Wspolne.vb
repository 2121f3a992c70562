Imports JK_Bibliotekax_3_5
Imports JK_Opt_Importer5

' What every test shares: the settings of the stand-ins that tests/run starts, a shown Form1, an import run.
Module Wspolne
    ''' <summary>
    ''' Steps four folders up from the test binaries to reach the repository root, which holds
    ''' stubs/Optima.
    ''' </summary>
    Public ReadOnly Folder_Repo As String = IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../")
    Public ReadOnly Folder_Feed As String = Environment.GetEnvironmentVariable("JK_FEED")
    ''' <summary>
    ''' Path.Combine throws if HOME is unset, which fails every test that touches this module.
    ''' </summary>
    Public ReadOnly Folder_Foto As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "foto")

    ''' <summary>
    ''' The connection settings must be in the registry before Form1 is built. Passwords are stored
    ''' through JK_Kr with an empty third argument. DoEvents handles queued messages from Show
    ''' before the test goes on.
    ''' </summary>
    Public Function Nowy_Form1() As Form1
        IO.Directory.CreateDirectory(Folder_Foto)
        JK_Rejestry.Rejestr_Zapisz("Serwer_Nazwa", "127.0.0.1,14330")
        JK_Rejestry.Rejestr_Zapisz("Serwer_Baza_Akronim", "CDN_Test")
        JK_Rejestry.Rejestr_Zapisz("Serwer_Uzytkownik", "sa")
        JK_Rejestry.Rejestr_Zapisz("Serwer_Haslo", JK_Kr("sa", True, ""))
        JK_Rejestry.Rejestr_Zapisz("Nakladka_Operator", "ADMIN")
        JK_Rejestry.Rejestr_Zapisz("Nakladka_Haslo", JK_Kr("", True, ""))
        JK_Rejestry.Rejestr_Zapisz("Sciezka_Optima", Folder_Repo & "stubs/Optima")
        JK_Rejestry.Rejestr_Zapisz("Gdzie zapisać foto", Folder_Foto)
        Dim _Form As New Form1
        _Form.Show()
        Application.DoEvents()
        Return _Form
    End Function

    Public Sub Importuj(ByVal _Form As Form1, ByVal _Przedrostek As String)
        _Form.TextBox2.Text = _Przedrostek
        ' Does nothing while Button_Zapisz is disabled, so a load must come first.
        _Form.Button_Zapisz.PerformClick()
    End Sub

    Public Function Licz(ByVal sql As String) As Integer
        ' The scalar is converted to Integer, so it serves both counts and id lookups; a NULL
        ' result fails the conversion.
        Return Tabela_WykonajPolecenie_Scalar(sql, False)
    End Function
End Module
