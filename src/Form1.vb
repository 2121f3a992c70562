' Imports products from an XML document into the CDN item catalogue. The load button reads the XML
' into _Dokument_XML. The import button logs in through CDNBase, walks each products/product
' element, creates or updates one item per product by dispatching on child element names, and then
' logs out. Category paths become group trees through stored procedures, and image URLs are
' downloaded to a local folder, optionally shrunk, inserted into CDN.DaneBinarne and linked to the
' item through a binary attribute. Compression settings and the photo folder come from registry
' values read at load, and _load keeps the change handlers from writing them back during startup.
Imports CDNBase
Imports CDNTwrb1
Imports OP_Twrb2Lib
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' Filled by Button_Wczytaj_Click and read by Button_Zapisz_Click; the import button is enabled
    ''' only after a successful load.
    ''' </summary>
    Private _Dokument_XML As New XmlDataDocument
    ''' <summary>
    ''' Prepended to each XML id to form the item code; it is replaced from TextBox2 at the start of
    ''' every import.
    ''' </summary>
    Private _Przedrostek As String = "XX1XX_"
    ''' <summary>
    ''' Created by LogowanieAutomatyczne and set back to Nothing by Wylogowanie.
    ''' </summary>
    Public Application As CDNBase.Application = Nothing
    ''' <summary>
    ''' Source of every session the import creates; it is cleared on logout.
    ''' </summary>
    Public Login As CDNBase.ILogin
    Public Sesja As CDNBase.AdoSession

    Public GenerujDokumenty_BLAD As Boolean = False

    Public Form_Status As New JK_Bibliotekax_3_5.Form_Status
    Public JK_Progres As New JK_Bibliotekax_3_5.JK_Progres

    ''' <summary>
    ''' Set once at load. When True, the import stops after 200 products.
    ''' </summary>
    Private demo As Boolean = False

    Public Sub New()

        InitializeComponent()

        ' Each pair holds a key name and a value. The key names match those later read through
        ' Rejestr_Odczytaj for the photo attribute code and the photo folder.
        JK_Bibliotekax_3_5.JK_Module1.DGV_Par_Dodatkowe = New ArrayList
        JK_Bibliotekax_3_5.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Kod atrybutu foto", "FOTO"})
        JK_Bibliotekax_3_5.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Gdzie zapisać foto", "c:\foto"})

        JK_Bibliotekax_3_5.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)
        JK_Bibliotekax_3_5.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_3_5.Module_JK_Tabele._Sprawdzac_Wersje = True
        JK_Bibliotekax_3_5.Module_JK_Tabele.Ustal_Connection(Me)
        ' Me.Tag is read after Ustal_Connection has received the form; if it is False, End
        ' terminates the whole application before the form is shown.
        If Me.Tag = False Then End

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        demo = JK_Bibliotekax_3_5.JK_Czy_Demo()
        ' Stores under "Parametry2" a value built from the current time passed twice through
        ' JK_Kr.
        JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_3_5.JK_Kr(JK_Bibliotekax_3_5.JK_Kr(Now.ToString & 12345, True, ""), True, ""))
        Me.Text = "Opt Importer 5 [" & JK_Bibliotekax_3_5._Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"

        ' The compression settings are read only when the licence number is at least 1, which is
        ' the same test dodaj_atrybuty_binarne uses before compressing; otherwise the form is made
        ' narrower.
        If JK_Bibliotekax_3_5._Licencja_WersjaNr >= 1 Then

            If JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Czy_jest("Automatycznie zmniejszaj") = True Then

                ' The box is checked only when the stored text is "TAK" in any letter case, which
                ' is the value the CheckedChanged handler writes.
                Me.CheckBox_Automatycznie_KompresujZdjecia.Checked = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Automatycznie zmniejszaj").ToUpper = "TAK"

            Else
                Me.CheckBox_Automatycznie_KompresujZdjecia.Checked = False
            End If

            If JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Czy_jest("Zmniejszaj do rozmiaru") = True Then
                ' The stored string is converted implicitly to the control's Decimal value. When
                ' the keys are absent, the defaults are 190000 bytes and 5 percent.
                Me.NumericUpDown_WielkoscwBajtach.Value = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Zmniejszaj do rozmiaru")
            Else
                Me.NumericUpDown_WielkoscwBajtach.Value = 190000
            End If
            If JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Czy_jest("Zmniejszaj o procent") = True Then
                Me.NumericUpDown_Postep_Kompresji.Value = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Zmniejszaj o procent")
            Else
                Me.NumericUpDown_Postep_Kompresji.Value = 5
            End If
            Me.Width = 689
            Me.Height = 294
        Else
            Me.Width = 363
            Me.Height = 294
        End If

        Me.Refresh()
        ' Photo paths are later built by plain concatenation of this value and the file name, so
        ' it serves as the folder prefix.
        _sciezka_do_foto = JK_Bibliotekax_3_5.JK_LastChar(JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Gdzie zapisać foto"), "\")
        ' Cleared last so that the ValueChanged and CheckedChanged events raised while the values
        ' above were set do not write them back to the registry.
        _load = False

    End Sub

    ''' <summary>
    ''' Calls TwrGrupyAdd once for each level of the path and returns the value read from the last
    ''' call, or -1 when no level produced a call. For "Dom\Kuchnia" the calls use "\ Dom" and then
    ''' "\ Dom\ Kuchnia", each with its own segment as the name.
    ''' </summary>
    Private Function dodaj_grupy(ByVal _Sciezka As String, ByVal _Nazwa As String) As Integer
        Dim _Ojciec As Integer = -1

        Dim strArr() As String

        strArr = _Sciezka.Split("\")

        Dim _Sciezka_Grupy As String = ""
        Dim _Polecenie_SQL As String
        For Each str As String In strArr
            str = str.Trim
            _Sciezka_Grupy = _Sciezka_Grupy & "\ " & str
            ' An empty segment, such as the first segment of a path that starts with "\", gives "\
            ' ", which trims to "\" and makes no call. That segment still stays in the accumulated
            ' path.
            If _Sciezka_Grupy.Trim <> "" And _Sciezka_Grupy.Trim <> "\" Then

                _Polecenie_SQL = ""
                _Polecenie_SQL = _Polecenie_SQL & _
                            "DECLARE" & vbTab & "@return_value int," & vbTab & "@GidNumer int " & vbNewLine
                ' Apostrophes are doubled so that values stay inside their N'...' literals. The
                ' batch selects @GidNumer before the return value, so @GidNumer is the first
                ' result.
                _Polecenie_SQL = _Polecenie_SQL & _
                    "EXEC @return_value = [CDN].[TwrGrupyAdd] " & _
                    "@sciezka = N'" & _Sciezka_Grupy.Replace("'", "''") & "', @nazwa = N'" & str.Replace("'", "''") & "' , " & _
                    "@GidNumer = @GidNumer OUTPUT " & vbNewLine
                _Polecenie_SQL = _Polecenie_SQL & _
                    "SELECT @GidNumer as N'@GidNumer' " & vbNewLine
                _Polecenie_SQL = _Polecenie_SQL & _
                            "SELECT" & vbTab & "'Return Value' = @return_value"

                _Ojciec = JK_Bibliotekax_3_5.Tabela_WykonajPolecenie_Scalar(_Polecenie_SQL, False)

            End If
        Next

        Return _Ojciec

    End Function

    Private Function dodaj_grupe(ByVal _Kod As String, ByVal _Nazwa As String, ByVal _Ojciec As Integer) As Integer

        Dim _Polecenie_SQL As String = ""
        _Polecenie_SQL = _Polecenie_SQL & _
                            "DECLARE" & vbTab & "@return_value int," & vbTab & "@GidNumer int " & vbNewLine
        _Polecenie_SQL = _Polecenie_SQL & _
            "EXEC @return_value = [CDN].[TwrGrupaAdd] " & _
            "@kod = N'" & _Kod.Replace("'", "''") & "', @nazwa = N'" & _Nazwa.Replace("'", "''") & "', @ojciec = " & _Ojciec & ", " & _
            "@GidNumer = @GidNumer OUTPUT " & vbNewLine
        _Polecenie_SQL = _Polecenie_SQL & _
            "SELECT @GidNumer as N'@GidNumer' " & vbNewLine
        _Polecenie_SQL = _Polecenie_SQL & _
                    "SELECT 'Return Value' = @return_value "

        Return JK_Bibliotekax_3_5.Tabela_WykonajPolecenie_Scalar(_Polecenie_SQL, False)

    End Function

    ''' <summary>
    ''' Looks up the type-1 attribute definition whose code is stored in the registry and proceeds
    ''' only when its Format is 5. It then adds the attribute, downloads the image, stores the bytes
    ''' as a new CDN.DaneBinarne row and links that row's id to the attribute. Each stage's
    ''' exception is logged rather than thrown.
    ''' </summary>
    Private Sub dodaj_atrybuty_binarne(ByRef _Towar As CDNTwrb1.ITowar, ByVal _nazwa_foto As String, ByVal _URL As String)

        Dim _Kod_Atrybutu As String = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu foto")
        Dim _Atrybut As New CDNTwrb1.TwrAtrybut
        Try
            ' The code is trimmed and upper-cased before the lookup.
            Dim _DefAtr_rodzaj As Object = _Towar.Session.CreateObject("CDN.DefAtrybuty", "DeA_Typ=1 and DeA_Kod='" & _Kod_Atrybutu.Trim.ToUpper.Replace("'", "''") & "'")

            If _DefAtr_rodzaj.Format = 5 Then

                ' The attribute is added before the download. If the download or insert fails, it
                ' still remains on the item with DABID 0.
                _Atrybut = CType(_Towar.Atrybuty.AddNew, CDNTwrb1.TwrAtrybut)
                _Atrybut.DefAtrybut = _DefAtr_rodzaj


                Dim _DABID As Integer = 0

                Try
                    Dim client As New System.Net.WebClient

                    Try
                        ' The name comes from the URL's last segment and is checked before it is
                        ' joined to the folder, so it cannot carry path separators or be "." or
                        ' "..".
                        If Not Czy_Poprawna_Nazwa_Pliku(_nazwa_foto) Then
                            Throw New ArgumentException("Nieprawidłowa nazwa pliku: " & _nazwa_foto)
                        End If
                        ' The file is saved as folder plus name, replacing any existing file with
                        ' that name.
                        client.DownloadFile(New Uri(_URL).ToString(), _sciezka_do_foto & _nazwa_foto)

                        Dim _plikStream As IO.FileStream
                        If JK_Bibliotekax_3_5._Licencja_WersjaNr >= 1 Then
                            Dim _plik2Stream As New IO.FileStream(_sciezka_do_foto & _nazwa_foto, IO.FileMode.Open)
                            ' The file is opened only to read its size and is closed before any
                            ' compression touches it.
                            Dim _Wielkosc_Oryginalna As Integer = _plik2Stream.Length
                            _plik2Stream.Close()

                            ' The extension runs from the last dot and is upper-cased. For a name
                            ' with no dot, InStrRev returns 0, Mid throws, and the inner Catch
                            ' logs the error.
                            Dim _rozszerzenie As String = Mid(_nazwa_foto, InStrRev(_nazwa_foto, ".")).ToUpper

                            ' A file is compressed only if automatic compression is checked and it
                            ' is larger than the target plus one step. For example, 190000 × 1.05 =
                            ' 199500, so a 199000-byte JPG is stored unchanged.
                            If Me.CheckBox_Automatycznie_KompresujZdjecia.Checked And _Wielkosc_Oryginalna > CInt(Me.NumericUpDown_WielkoscwBajtach.Value * (1 + (Me.NumericUpDown_Postep_Kompresji.Value / 100))) And _
                                (_rozszerzenie = ".JPG" Or _rozszerzenie = ".PNG" Or _rozszerzenie = ".BMP") Then

                                ' The compressed result is read back from the same folder under
                                ' the original name prefixed with "_".
                                JK_Kompresuj_Zdjecie(_sciezka_do_foto, _nazwa_foto, _Wielkosc_Oryginalna, Me.NumericUpDown_WielkoscwBajtach.Value, Me.NumericUpDown_Postep_Kompresji.Value)

                                _plikStream = New IO.FileStream(_sciezka_do_foto & "_" & _nazwa_foto, IO.FileMode.Open)
                                JK_Bibliotekax_3_5.JK_Redukuj_Pamiec()
                            Else

                                ' This message is logged whenever compression is not applied,
                                ' including when the checkbox is unchecked or the extension is not
                                ' JPG, PNG or BMP.
                                dodajopis("#PPomijam plik " & _sciezka_do_foto & _nazwa_foto & " wielkość pliku:" & _Wielkosc_Oryginalna)

                                _plikStream = New IO.FileStream(_sciezka_do_foto & _nazwa_foto, IO.FileMode.Open)
                            End If


                        Else
                            _plikStream = New IO.FileStream(_sciezka_do_foto & _nazwa_foto, IO.FileMode.Open)
                        End If
                        ' The buffer is sized to the file length and filled by one Read call, and
                        ' the file is closed before the insert.
                        Dim _arr(_plikStream.Length - 1) As Byte

                        _plikStream.Read(_arr, 0, _plikStream.Length)
                        _plikStream.Close()

                        dodajopis("Wielkość zdjęcia " & _arr.Length & ".")

                        Dim sql As String
                        ' The bytes go into DAB_Wartosc and the file name into both name columns.
                        ' Both timestamps are Now formatted into string literals, and the trailing
                        ' SELECT returns the new identity for ExecuteScalar.
                        sql = "INSERT INTO CDN.DaneBinarne (DAB_MagazynDanych, DAB_Wartosc, DAB_TwAID, DAB_NazwaPliku, DAB_Nazwa, DAB_TS_Zal, DAB_TS_Mod, DAB_Rozmiar, DAB_Sciezka) "
                        sql += " VALUES(0, @photo, 0, @nazwa, @nazwa,'" & Now & "','" & Now & "', 0,'')"
                        sql += "; SELECT DAB_DABID FROM CDN.DaneBinarne WHERE DAB_DABID = @@IDENTITY"

                        ' Runs on Connection_Baza rather than through the CDN session, so this row
                        ' is not part of the session's Save.
                        Dim MyCommand As New SqlClient.SqlCommand(sql, JK_Bibliotekax_3_5.Connection_Baza)
                        Dim ImageParameter As New SqlClient.SqlParameter("@photo", SqlDbType.Image)
                        ImageParameter.Value = _arr

                        MyCommand.Parameters.Add(ImageParameter)
                        MyCommand.Parameters.AddWithValue("@nazwa", _nazwa_foto)
                        _DABID = CType(MyCommand.ExecuteScalar(), Integer)
                    Catch ex As Exception
                        dodajopis("#CTowar: " & _Towar.Kod & " - Błąd pobierania zdjęcia! " & _URL & vbNewLine & vbNewLine & ex.Message)
                    End Try
                Catch ex As Exception
                    dodajopis("#CBłąd dodawania danej binarnej atrybutu ! " & vbNewLine & vbNewLine & ex.Message)
                End Try

                ' Assigned whether or not the insert succeeded; it stays 0 when the insert failed.
                _Atrybut.DABID = _DABID

            End If
        Catch ex As Exception
            dodajopis("#CBłąd dodawania atrybutu ! " & vbNewLine & vbNewLine & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rejects null or empty names, any character from GetInvalidFileNameChars (which includes "\"
    ''' and "/"), and the names "." and "..". For example, "a/b.jpg" gives False.
    ''' </summary>
    Private Shared Function Czy_Poprawna_Nazwa_Pliku(ByVal _nazwa As String) As Boolean
        Return Not String.IsNullOrEmpty(_nazwa) AndAlso _
            _nazwa.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0 AndAlso _
            _nazwa <> "." AndAlso _nazwa <> ".."
    End Function

    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        Try

            JK_Bibliotekax_3_5.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            ' Lets the progress form paint before the blocking Load call.
            My.Application.DoEvents()

            dodajopis("Wczytuję plik XML...")
            ' A new document replaces the previous one, which cannot be loaded twice. The import
            ' button becomes enabled only after a successful load.
            _Dokument_XML = New XmlDataDocument
            _Dokument_XML.Load("ftp://shop.example/web_serwis_xml/products.xml")
            Me.Button_Zapisz.Enabled = True
            dodajopis("Plik XML wczytany poprawnie.")
            Me.Focus()
        Catch ex As Exception
            ' A failed load disables the import, because the previous document has already been
            ' replaced by an empty one.
            Me.Button_Zapisz.Enabled = False
            dodajopis("#CBłąd wczytywania pliku XML!")
        End Try
        JK_Bibliotekax_3_5.JK_Progres_Ukryj(JK_Progres)
    End Sub

    ''' <summary>
    ''' Imports the loaded XML. Each product gets its own session, which is saved when the next
    ''' product's "id" arrives or after the loop ends.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        Dim _Towar As CDNTwrb1.Towar

        _Przedrostek = TextBox2.Text

        Dim _aktualny_produkt As Integer = 0

        Try

            ' The login result is not checked. If login threw, Login keeps its earlier value, and
            ' when that value is Nothing, CreateSession throws into the outer Catch.
            LogowanieAutomatyczne()

            Dim _utworz_nowy_towar As Boolean = False
            Dim _Sesja As CDNBase.AdoSession
            Dim _Towar_Obiekt As Object
            _Sesja = Login.CreateSession()

            ' Only a top-level "products" element with "product" children is read. Element names
            ' are case-sensitive, so images must be under "Images".
            For Each node As XmlNode In _Dokument_XML.ChildNodes
                If node.Name = "products" Then
                    For Each node1 As XmlNode In node.ChildNodes
                        If node1.Name = "product" Then

                            _aktualny_produkt += 1
                            ' In demo mode, reaching the 201st product calls JK_Czy_Demo again and
                            ' ends the product loop, so at most 200 products are imported.
                            If demo = True And _aktualny_produkt > 200 Then
                                JK_Bibliotekax_3_5.JK_Czy_Demo()
                                Exit For
                            End If

                            ' Fields are applied in document order, and "id" must come first
                            ' because it sets _Towar. Any element before it acts on the previous
                            ' product's item.
                            For Each node2 As XmlNode In node1.ChildNodes

                                Select Case node2.Name

                                    Case "id"

                                        ' Saves the previous product's session before opening a
                                        ' new one. On the first product this saves the initial,
                                        ' unused session.
                                        _Sesja.Save()
                                        JK_Bibliotekax_3_5.JK_Redukuj_Pamiec()
                                        _Sesja = Login.CreateSession()
                                        Try

                                            _Towar_Obiekt = _Sesja.CreateObject("CDN.Towary")
                                            ' A lookup that throws, as when no item has the code,
                                            ' falls into the Catch, which creates a new item with
                                            ' that code.
                                            _Towar = CType(_Towar_Obiekt.Item("Twr_Kod = '" & (_Przedrostek & node2.InnerText).Replace("'", "''") & "' "), CDNTwrb1.Towar)
                                            _utworz_nowy_towar = False

                                        Catch ex As Exception
                                            Dim _Towar_Obiekt_AddNew As Object = _Sesja.CreateObject("CDN.Towary", Nothing)
                                            _Towar = CType(_Towar_Obiekt_AddNew.AddNew, CDNTwrb1.Towar)
                                            _Towar.Kod = _Przedrostek & node2.InnerText
                                            _utworz_nowy_towar = True
                                        End Try

                                        ' VAT rate 23, flag 2 and unit "szt" are set on every
                                        ' item, new or existing, overwriting earlier values.
                                        _Towar.Stawka = 23
                                        _Towar.Flaga = 2
                                        _Towar.StawkaZak = 23
                                        _Towar.FlagaZak = 2
                                        _Towar.JM = "szt"
                                    Case "name"
                                        _Towar.Nazwa = node2.InnerText
                                        dodajopis("Dodaję towar: " & _Towar.Kod & " - " & _Towar.Nazwa)
                                    Case "description"
                                        _Towar.Opis = node2.InnerText
                                    Case "price"
                                        Try
                                            ' The price goes into price number 5. The "." is
                                            ' turned into "," before assignment, and any failure
                                            ' is logged.
                                            Dim _Cena = CType(_Towar.Ceny.Item("TwC_TwCNumer=5"), CDNTwrb1.Cena)
                                            _Cena.Wartosc = node2.InnerText.Replace(".", ",")
                                        Catch ex As Exception
                                            dodajopis("#CBłąd dodawania ceny dla towaru: " & _Towar.Kod & " - " & _Towar.Nazwa & " - " & ex.Message)
                                        End Try

                                    Case "weight"
                                        ' Uses the same "." to "," conversion as the price but has
                                        ' no Try. A failure here ends the whole import through the
                                        ' outer Catch, and the current product's session is not
                                        ' saved.
                                        _Towar.WagaKG = node2.InnerText.Replace(".", ",")

                                    Case "category"
                                        ' Applied only when the item has no group yet, so existing
                                        ' items keep their group. For "Dom\Kuchnia" the name
                                        ' passed is "Kuchnia", and errors are ignored without
                                        ' logging.
                                        If _Towar.TwGGIDNumer <= 0 Then
                                            Dim _Grupa As Integer

                                            Try
                                                _Grupa = dodaj_grupy(node2.InnerText, Mid(node2.InnerText, InStrRev(node2.InnerText, "\") + 1).Trim)
                                                If _Grupa > 0 And _Towar.TwGGIDNumer <> _Grupa Then
                                                    _Towar.TwGGIDNumer = _Grupa
                                                End If
                                            Catch ex As Exception
                                            End Try

                                        End If
                                    Case "producer"

                                        Try
                                            Dim Producent_Obiekt = _Sesja.CreateObject("CDN.Producenci")
                                            ' The producer is found by its trimmed code. If the
                                            ' lookup throws, a warning is logged and the item
                                            ' keeps its producer.
                                            Dim _Producent As OP_Twrb2Lib.Producent = CType(Producent_Obiekt.Item("Prd_Kod = '" & node2.InnerText.Trim.Replace("'", "''") & "' "), OP_Twrb2Lib.Producent)
                                            _Towar.PrdID = _Producent.ID
                                        Catch ex As Exception
                                            dodajopis("#PBrak kontrahenta - dostawcy: " & node2.InnerText & " dla towaru: " & _Towar.Kod & " - " & _Towar.Nazwa)
                                        End Try
                                    Case "Images"
                                        For Each node3 As XmlNode In node2.ChildNodes


                                            ' When CheckBox1 is checked, images are added only to
                                            ' newly created items; otherwise every item gets them,
                                            ' even if it already has images. The file name is the
                                            ' text after the last "/", so ".../img/a.jpg" gives
                                            ' "a.jpg".
                                            If CheckBox1.Checked Then
                                                If _utworz_nowy_towar = True Then
                                                    dodaj_atrybuty_binarne(_Towar, Mid(node3.InnerText, InStrRev(node3.InnerText, "/") + 1), node3.InnerText)
                                                End If
                                            Else
                                                dodaj_atrybuty_binarne(_Towar, Mid(node3.InnerText, InStrRev(node3.InnerText, "/") + 1), node3.InnerText)
                                            End If
                                        Next

                                    Case "supplier-code"
                                        _Towar.ProducentKod = node2.InnerText
                                    Case "barcode"
                                        ' The EAN must not already exist in the database for unit
                                        ' "szt". A duplicate is logged and not added, and an empty
                                        ' EAN is never added.
                                        Dim DT As DataTable = JK_Bibliotekax_3_5.Tabela_Select("TwE_TwEId", "CDN.TwrEan", "(TwE_JM = N'szt') AND (TwE_EAN = '" & node2.InnerText.Replace("'", "''") & "')", "", False)
                                        If DT.Rows.Count = 0 Then

                                            Try
                                                If node2.InnerText.Trim <> "" Then
                                                    Dim _EAN As CDNTwrb1.TwrEANClass = _Towar.KodyKreskowe.AddNew
                                                    _EAN.EAN = node2.InnerText
                                                    _EAN.JM = "szt"
                                                    _EAN.Domyslny = 0
                                                End If
                                            Catch ex As Exception
                                                dodajopis("#CBłąd dodawania EAN dla towaru: " & _Towar.Kod & " - " & _Towar.Nazwa & " - " & ex.Message)
                                            End Try

                                        Else
                                            dodajopis("#CBłąd dodawania EAN dla towaru: " & _Towar.Kod & " - " & _Towar.Nazwa & " - EAN musi być unikalny!")
                                        End If
                                    ' Stock data is read but ignored.
                                    Case "instock"

                                End Select
                            Next

                        End If
                    Next
                End If

            Next
            ' Saves the session of the last product.
            _Sesja.Save()

        Catch ex As Exception
            dodajopis("#CBłąd dodawania towarów! - " & ex.Message)
        End Try

        Try
            ' Logout is attempted after every import, even a failed one, and its errors are
            ' ignored.
            Wylogowanie()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stays True until Form1_Load finishes. The three handlers below write to the registry only
    ''' once it is False.
    ''' </summary>
    Private _load As Boolean = True
    ''' <summary>
    ''' Folder for downloaded photos, set at load from "Gdzie zapisać foto".
    ''' </summary>
    Private _sciezka_do_foto As String = ""

    Private Sub CheckBox_Automatycznie_KompresujZdjecia_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Automatycznie_KompresujZdjecia.CheckedChanged

        If _load = False Then
            JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Zapisz("Automatycznie zmniejszaj", IIf(CheckBox_Automatycznie_KompresujZdjecia.Checked = True, "TAK", "NIE"))
        End If

    End Sub

    Private Sub NumericUpDown_WielkoscwBajtach_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown_WielkoscwBajtach.ValueChanged

        If _load = False Then
            JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Zapisz("Zmniejszaj do rozmiaru", Me.NumericUpDown_WielkoscwBajtach.Value)
        End If

    End Sub

    Private Sub NumericUpDown_Postep_Kompresji_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDown_Postep_Kompresji.ValueChanged

        If _load = False Then
            JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Zapisz("Zmniejszaj o procent", Me.NumericUpDown_Postep_Kompresji.Value)
        End If

    End Sub

    ''' <summary>
    ''' Reads the operator, the password (through JK_Kr) and the database acronym from the registry,
    ''' sets the current directory to the stored program path, locks, and logs in. It returns True
    ''' only when the login does not throw and HASPErrorDesc is empty.
    ''' </summary>
    Public Function LogowanieAutomatyczne() As Boolean

        Dim _ret As Boolean = False

        dodajopis("Rozpoczynam logowanie do Optimy...")

        Try

            Dim _Operator As String = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator")
            Dim _Haslo As String = JK_Bibliotekax_3_5.JK_Kr(JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Nakladka_Haslo"), False, "")
            ' Removes every "CDN_" from the acronym, so "CDN_Firma" becomes "Firma".
            Dim _Baza_Akronim As String = Replace(JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj("Serwer_Baza_Akronim"), "CDN_", "")

            Application = New CDNBase.Application

            JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            Environment.CurrentDirectory = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            My.Computer.FileSystem.CurrentDirectory = JK_Bibliotekax_3_5.JK_Rejestry.Rejestr_Odczytaj_Sciezka_Optima()
            Application.LockApp(513, 5000)
            Login = Application.Login(_Operator, _Haslo, _Baza_Akronim)
            ' A login that does not throw can still report a problem here. That problem is logged
            ' and the function returns False.
            If Application.HASPErrorDesc.Trim <> "" Then
                dodajopis("#C" & Application.HASPErrorDesc.Trim)
            Else
                _ret = True
                dodajopis("Logowanie do Optimy poprawne.")
            End If
        Catch ex As Exception
            dodajopis("#CBłąd logowania do Optimy! " & vbNewLine & ex.Message)
        End Try
        Return _ret

    End Function

    ''' <summary>
    ''' Clears Login, unlocks and drops Application. If Application is Nothing, UnlockApp throws
    ''' into the empty Catch, and the final message is not logged.
    ''' </summary>
    Public Sub Wylogowanie()

        dodajopis("Rozpoczynam Wylogowanie z Optimy...")

        Try
            Login = Nothing
            Application.UnlockApp()
            Application = Nothing
            dodajopis("Wylogowano z Optimy.")
        Catch ex As Exception

        End Try

    End Sub


End Class
