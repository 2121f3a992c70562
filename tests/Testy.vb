Imports JK_Bibliotekax_3_5
Imports JK_Opt_Importer5

''' <summary>
''' Each fact drives a shown Form1 through its buttons against the CDN_Test database and checks the
''' result with SQL. Tests also share registry values and the module fields _Licencja_Wersja and
''' _Licencja_WersjaNr, so a test that changes those fields puts them back in Finally.
''' </summary>
Public Class Testy

    <Fact>
    Public Sub Start_laczy_z_baza_i_otwiera_okno_demo()
        Dim _Form = Nowy_Form1()
        Assert.True(_Form.Tag)
        Assert.StartsWith("Opt Importer 5 [DEMO ver.", _Form.Text)
        ' A demo layout is 363 wide, and the licensed layout with _Licencja_WersjaNr = 1 is 689
        ' wide.
        Assert.Equal(363, _Form.Width)
        ' With _Licencja_Wersja emptied first, the stored value "1|PRO|AAAA" must still leave the
        ' program in demo mode with version number 0.
        JK_Rejestry.Rejestr_Zapisz("Licencja", "1|PRO|AAAA")
        _Licencja_Wersja = ""
        Assert.True(JK_Czy_Demo())
        Assert.Equal(0, _Licencja_WersjaNr)
        _Form.Close()
    End Sub

    <Fact>
    Public Sub Ustawienia_hasla_i_wartosci_domyslne()
        ' A round trip works only when both calls pass the same third argument: True then False
        ' with "" gives the text back, while "klucz" then "" does not.
        Assert.Equal("tajne hasło", JK_Kr(JK_Kr("tajne hasło", True, ""), False, ""))
        Assert.NotEqual("tajne hasło", JK_Kr("tajne hasło", True, ""))
        Assert.NotEqual("tajne hasło", JK_Kr(JK_Kr("tajne hasło", True, "klucz"), False, ""))
        ' A name added to DGV_Par_Dodatkowe with a default makes Rejestr_Odczytaj return that
        ' default until a value is written; a name in neither place reads as "".
        JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Parametr testowy", "domyślny"})
        Assert.Equal("domyślny", JK_Rejestry.Rejestr_Odczytaj("Parametr testowy"))
        JK_Rejestry.Rejestr_Zapisz("Parametr testowy", "zapisany")
        Assert.Equal("zapisany", JK_Rejestry.Rejestr_Odczytaj("Parametr testowy"))
        Assert.Equal("", JK_Rejestry.Rejestr_Odczytaj("Nieznany parametr"))
    End Sub

    <Fact>
    Public Sub Wczytaj_plik_XML_blad_na_czerwono_potem_poprawnie()
        Dim _Form = Nowy_Form1()
        Dim _Plik = Folder_Feed & "/web_serwis_xml/products.xml"
        ' The feed file is put back right after the failing click and before any assert, so a
        ' failed assert cannot leave it missing for later tests.
        IO.File.Move(_Plik, _Plik & ".bak")
        _Form.Button_Wczytaj.PerformClick()
        IO.File.Move(_Plik & ".bak", _Plik)
        Assert.False(_Form.Button_Zapisz.Enabled)
        Dim _Log As RichTextBox = _Form.Form_Status.Controls(0)
        Assert.Contains("Wczytuję plik XML...", _Log.Text)
        Assert.DoesNotContain("#C", _Log.Text)
        ' If the error message is absent, IndexOf gives -1 and Select throws, so the test also
        ' fails on a missing message.
        _Log.Select(_Log.Text.IndexOf("Błąd wczytywania pliku XML!"), 5)
        Assert.Equal(Color.Red.ToArgb, _Log.SelectionColor.ToArgb)
        ' A good load after a failed one must enable Button_Zapisz again, and so must a repeated
        ' load.
        For i = 1 To 2
            _Form.Button_Wczytaj.PerformClick()
            Assert.True(_Form.Button_Zapisz.Enabled)
        Next
        _Form.Close()
    End Sub

    <Fact>
    Public Sub Import_tworzy_towary_a_drugi_raz_je_poprawia()
        Dim _Form = Nowy_Form1()
        _Form.Button_Wczytaj.PerformClick()
        ' Running the import twice with the same prefix must still give 3 rows, so the second run
        ' updates rows rather than adding them.
        For i = 1 To 2
            Importuj(_Form, "IMP_")
            Assert.Equal(3, Licz("SELECT COUNT(*) FROM CDN.Towary WHERE Twr_Kod LIKE 'IMP_%'"))
        Next
        Dim DT = Tabela_Select("*", "CDN.Towary", "Twr_Kod = 'IMP_101'", "", False)
        Dim _Wiersz = DT.Rows(0)
        Assert.Equal("Kosiarka elektryczna", _Wiersz("Twr_Nazwa"))
        Assert.Equal("szt", _Wiersz("Twr_JM"))
        Assert.Equal(23, CInt(_Wiersz("Twr_Stawka")))
        Assert.Equal(12.5, CDbl(_Wiersz("Twr_WagaKG")))
        Assert.Equal("BSH-ROT-32", _Wiersz("Twr_ProducentKod"))
        Assert.Equal(Licz("SELECT Prd_PrdId FROM CDN.Producenci WHERE Prd_Kod = 'BOSCH'"), CInt(_Wiersz("Twr_PrdId")))
        Assert.Equal(499.99, CDbl(Tabela_WykonajPolecenie_Scalar("SELECT TwC_Wartosc FROM CDN.TwrCeny WHERE TwC_TwCNumer = 5 AND TwC_TwrId = " & _Wiersz("Twr_TwrId"), False)))
        ' Ogród must hang under a top-level Dom (TwG_GrONumer = 0), and Dom must exist once even
        ' after two imports.
        Dim _Ogrod = Licz("SELECT TwG_GIDNumer FROM CDN.TwrGrupy WHERE TwG_Nazwa = 'Ogród'")
        Assert.Equal(_Ogrod, CInt(_Wiersz("Twr_TwGGIDNumer")))
        Assert.Equal(Licz("SELECT TwG_GIDNumer FROM CDN.TwrGrupy WHERE TwG_Nazwa = 'Dom' AND TwG_GrONumer = 0"), Licz("SELECT TwG_GrONumer FROM CDN.TwrGrupy WHERE TwG_GIDNumer = " & _Ogrod))
        Assert.Equal(1, Licz("SELECT COUNT(*) FROM CDN.TwrGrupy WHERE TwG_Nazwa = 'Dom'"))
        ' The barcode of the last product is already used by the first one, so only one row has it.
        Assert.Equal(1, Licz("SELECT COUNT(*) FROM CDN.TwrEan WHERE TwE_EAN = '5901234123457'"))
        ' The skipped barcode leaves IMP_103 with no barcode row at all.
        Assert.Equal(0, Licz("SELECT COUNT(*) FROM CDN.TwrEan e JOIN CDN.Towary t ON t.Twr_TwrId = e.TwE_TwrId WHERE t.Twr_Kod = 'IMP_103'"))
        _Form.Close()
    End Sub

    <Fact>
    Public Sub Zdjecia_tylko_do_nowych_towarow_albo_do_wszystkich()
        Dim _Form = Nowy_Form1()
        Dim sql = "SELECT COUNT(*) FROM CDN.TwrAtrybuty a JOIN CDN.Towary t ON t.Twr_TwrId = a.TwA_TwrId JOIN CDN.DaneBinarne d ON d.DAB_DABID = a.TwA_DABID WHERE t.Twr_Kod LIKE 'FOT_%'"
        _Form.Button_Wczytaj.PerformClick()
        Importuj(_Form, "FOT_")
        ' The count goes 4, then 4, then 8. With CheckBox1 left checked, as this test assumes it
        ' starts, the repeat import adds no photos. Unchecked, every product gets its photos
        ' again.
        Assert.Equal(4, Licz(sql))
        Importuj(_Form, "FOT_")
        Assert.Equal(4, Licz(sql))
        _Form.CheckBox1.Checked = False
        Importuj(_Form, "FOT_")
        Assert.Equal(8, Licz(sql))
        _Form.Close()
    End Sub

    <Fact>
    Public Sub Kompresja_zdjecia_wiekszego_niz_cel_i_krok_tylko_gdy_wlaczona()
        Dim _Form = Nowy_Form1()
        ' Returns the byte length of the first stored photo for a product code. Rows(0) throws if
        ' the product has no photo.
        Dim Zdjecie = Function(_Kod As String) CType(Tabela_Select("DAB_Wartosc", "CDN.DaneBinarne JOIN CDN.TwrAtrybuty ON TwA_DABID = DAB_DABID JOIN CDN.Towary ON Twr_TwrId = TwA_TwrId", "Twr_Kod = '" & _Kod & "'", "", False).Rows(0)(0), Byte()).Length
        ' Version 1 turns on the licensed behaviour this test needs. Finally resets it to 0 so
        ' later tests start in demo mode.
        _Licencja_WersjaNr = 1
        Try
            _Form.NumericUpDown_WielkoscwBajtach.Value = 5000
            _Form.Button_Wczytaj.PerformClick()
            Importuj(_Form, "KMP_")
            Assert.InRange(New IO.FileInfo(Folder_Foto & "/_donica.png").Length, 1, 5000)
            Assert.InRange(Zdjecie("KMP_103"), 1, 5000)
            Assert.False(IO.File.Exists(Folder_Foto & "/_kosiarka.jpg"))
            _Form.CheckBox_Automatycznie_KompresujZdjecia.Checked = False
            Importuj(_Form, "KMN_")
            ' With compression off, the photo keeps its full 13103 bytes, well over the 5000-byte
            ' target used above.
            Assert.Equal(13103, Zdjecie("KMN_103"))
        Finally
            _Licencja_WersjaNr = 0
            _Form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Ustawienia_kompresji_zapisane_i_odczytane()
        _Licencja_Wersja = "TEST"
        _Licencja_WersjaNr = 1
        Try
            Dim _Form = Nowy_Form1()
            Assert.Equal(689, _Form.Width)
            _Form.CheckBox_Automatycznie_KompresujZdjecia.Checked = True
            _Form.NumericUpDown_WielkoscwBajtach.Value = 123456
            _Form.NumericUpDown_Postep_Kompresji.Value = 7
            _Form.Close()
            ' Closing the form writes the settings to the registry, and a new form reads them
            ' back.
            Assert.Equal("TAK", JK_Rejestry.Rejestr_Odczytaj("Automatycznie zmniejszaj"))
            _Form = Nowy_Form1()
            Assert.True(_Form.CheckBox_Automatycznie_KompresujZdjecia.Checked)
            Assert.Equal(123456D, _Form.NumericUpDown_WielkoscwBajtach.Value)
            Assert.Equal(7D, _Form.NumericUpDown_Postep_Kompresji.Value)
            _Form.Close()
        Finally
            _Licencja_Wersja = ""
            _Licencja_WersjaNr = 0
        End Try
    End Sub

    <Fact>
    Public Sub Demo_importuje_najwyzej_200_towarow()
        Dim _Form = Nowy_Form1()
        Dim _Xml As New Text.StringBuilder("<products>")
        For i = 1 To 201
            _Xml.Append("<product><id>" & i & "</id><name>Towar " & i & "</name></product>")
        Next
        ' The 201 products go straight into the private _Dokument_XML field, and Button_Zapisz is
        ' enabled by hand, because PerformClick does nothing on a disabled button. Codes run
        ' DEMO_1 to DEMO_201, and the demo keeps 200.
        Dim _Dokument As Xml.XmlDocument = GetType(Form1).GetField("_Dokument_XML", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(_Form)
        _Dokument.LoadXml(_Xml.Append("</products>").ToString)
        _Form.Button_Zapisz.Enabled = True
        Importuj(_Form, "DEMO_")
        Assert.Equal(200, Licz("SELECT COUNT(*) FROM CDN.Towary WHERE Twr_Kod LIKE 'DEMO_%'"))
        _Form.Close()
    End Sub

    <Fact>
    Public Sub Blad_SQL_jako_SqlException_a_polaczenie_dziala_dalej()
        ' The form is opened and closed only for its setup of the server settings.
        Nowy_Form1().Close()
        Assert.Throws(Of SqlClient.SqlException)(Function() Tabela_WykonajPolecenie_Scalar("SELECT x FROM CDN.Brak", False))
        ' After the SqlException, the same call path must still answer a plain query.
        Assert.Equal(1, Licz("SELECT 1"))
    End Sub

End Class
