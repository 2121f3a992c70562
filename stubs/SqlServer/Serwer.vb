' Stands in for Microsoft SQL Server: speaks enough TDS 7.4 for SqlClient and runs the SQL on SQLite files.
Module Serwer
    Public _Folder As String
    Public _Blokada As New Object

    Sub Main(args As String())
        _Folder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(_Folder)
        Dim _Nasluch As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        _Nasluch.Start()
        Console.WriteLine("Nasłuchuję na 127.0.0.1:" & args(0))
        Do
            Dim _Klient As New Klient(_Nasluch.AcceptTcpClient())
            Dim _Watek As New Thread(AddressOf _Klient.Obsluz)
            _Watek.IsBackground = True
            _Watek.Start()
        Loop
    End Sub

    Function H(s As String) As Byte()
        s = s.Replace(" ", "")
        Dim _b(s.Length \ 2 - 1) As Byte
        For i = 0 To _b.Length - 1
            _b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return _b
    End Function

    Sub Done(w As BinaryWriter, status As Integer, ile As Long)
        w.Write(CByte(&HFD)) : w.Write(CShort(status)) : w.Write(CShort(0)) : w.Write(ile)
    End Sub
End Module

Class Klient
    Dim _Tcp As TcpClient
    Dim _s As NetworkStream
    Dim _db As SqliteConnection

    Sub New(k As TcpClient)
        _Tcp = k
        _s = k.GetStream()
    End Sub

    Sub Obsluz()
        Try
            Do
                Dim _Typ As Byte
                Dim _Dane = Czytaj(_Typ)
                If _Dane Is Nothing Then Exit Do
                Select Case _Typ
                    Case &H12 ' PRELOGIN: version, encryption not supported, no MARS
                        Wyslij(H("00001a0006 0100200001 0200210001 0300220000 0400220001 ff 0e000fa00000 02 00 00"))
                    Case &H10
                        Wyslij(Zaloguj(_Dane))
                    Case 1, 3
                        Wyslij(Wykonaj(_Dane, _Typ))
                    Case Else
                        Dim w As New BinaryWriter(New MemoryStream)
                        ' Any other message, an attention included, gets a plain DONE with status
                        ' 0. SQL Server acknowledges an attention with the DONE_ATTN bit set.
                        Done(w, 0, 0)
                        Wyslij(CType(w.BaseStream, MemoryStream).ToArray())
                End Select
            Loop
        Catch ex As Exception
        End Try
        If _db IsNot Nothing Then _db.Close()
        _Tcp.Close()
    End Sub

    ' One whole message (all its packets joined), or Nothing when the client has gone.
    Function Czytaj(ByRef typ As Byte) As Byte()
        Dim _ms As New MemoryStream, _h(7) As Byte
        Do
            If Not Pelne(_h) Then Return Nothing
            typ = _h(0)
            Dim _b(_h(2) * 256 + _h(3) - 9) As Byte
            If Not Pelne(_b) Then Return Nothing
            _ms.Write(_b, 0, _b.Length)
        Loop Until (_h(1) And 1) = 1
        Return _ms.ToArray()
    End Function

    Function Pelne(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim r = _s.Read(b, n, b.Length - n)
            If r <= 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Sub Wyslij(d As Byte())
        Dim p = 0, nr = 1
        Do
            Dim n = Math.Min(4088, d.Length - p)
            Dim _h As Byte() = {4, If(p + n = d.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, nr And 255, 0}
            _s.Write(_h, 0, 8)
            _s.Write(d, p, n)
            p += n : nr += 1
        Loop While p < d.Length
    End Sub

    Function Polecenie(sql As String) As SqliteCommand
        Return New SqliteCommand(sql, _db)
    End Function

    ' LOGIN7: opens the database named in the login (its file attached as CDN), any user and password.
    Function Zaloguj(d As Byte()) As Byte()
        Dim _Baza = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If _Baza = "" Then _Baza = "master"
        Dim _Plik = Path.Combine(_Folder, Path.GetFileName(_Baza) & ".db")
        SyncLock _Blokada
            ' A database that does not exist is created as a new file on the first login, and a
            ' CDN_ one is filled from schema.sql. SQL Server instead refuses a login to a database
            ' that is not there.
            Dim _Nowy = Not File.Exists(_Plik)
            _db = New SqliteConnection("Data Source=:memory:")
            _db.Open()
            ' Only tables named with CDN. reach the file. Unqualified ones land in the in-memory
            ' main database and are lost when the client disconnects, unlike tables in a SQL
            ' Server database.
            Polecenie("ATTACH DATABASE '" & _Plik.Replace("'", "''") & "' AS CDN").ExecuteNonQuery()
            If _Nowy And _Baza.ToUpper.StartsWith("CDN_") Then
                Polecenie(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))).ExecuteNonQuery()
            End If
        End SyncLock
        Dim w As New BinaryWriter(New MemoryStream)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + _Baza.Length * 2)) : w.Write(CByte(1))
        w.Write(CByte(_Baza.Length)) : w.Write(Encoding.Unicode.GetBytes(_Baza)) : w.Write(CByte(0))
        w.Write(H("e3 0800 07 05 09 04 d0 00 34 00"))
        w.Write(H("ad 1600 01 74000004 06")) : w.Write(Encoding.Unicode.GetBytes("Serwer")) : w.Write(H("0f000fa0"))
        Done(w, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' SQL batch (1) or RPC sp_executesql (3): runs it and builds the whole answer.
    Function Wykonaj(d As Byte(), typ As Byte) As Byte()
        Dim p = BitConverter.ToInt32(d, 0)
        Dim _Sql As String = ""
        Dim _Par As New List(Of SqliteParameter)
        If typ = 1 Then
            _Sql = Encoding.Unicode.GetString(d, p, d.Length - p)
        Else
            Dim r As New BinaryReader(New MemoryStream(d, p, d.Length - p))
            Dim n = r.ReadUInt16()
            If n = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(n * 2)
            r.ReadUInt16()
            Dim i = 0
            While r.BaseStream.Position < r.BaseStream.Length
                Dim _Nazwa = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                r.ReadByte()
                Dim v = Wartosc(r)
                If i = 0 Then _Sql = v Else If i > 1 Then _Par.Add(New SqliteParameter(_Nazwa, v))
                i += 1
            End While
        End If
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            SyncLock _Blokada
                Dim m = Regex.Match(_Sql, "EXEC\s+@\w+\s*=\s*\[?CDN\]?\.\[?(TwrGrupyAdd)\]?([^\r\n]*)", RegexOptions.IgnoreCase)
                If m.Success Then
                    Procedura(w, m)
                Else
                    Using c = Polecenie(Tlumacz(_Sql))
                        c.Parameters.AddRange(_Par.ToArray())
                        Using r = c.ExecuteReader()
                            Do
                                If r.FieldCount > 0 Then
                                    Dim _Nazwy(r.FieldCount - 1) As String
                                    For i = 0 To _Nazwy.Length - 1 : _Nazwy(i) = r.GetName(i) : Next
                                    Dim _Wiersze As New List(Of Object())
                                    While r.Read()
                                        Dim o(_Nazwy.Length - 1) As Object
                                        r.GetValues(o)
                                        _Wiersze.Add(o)
                                    End While
                                    Zestaw(w, _Nazwy, _Wiersze)
                                End If
                            Loop While r.NextResult()
                            Done(w, If(r.RecordsAffected >= 0, &H10, 0), Math.Max(0, r.RecordsAffected))
                        End Using
                    End Using
                End If
            End SyncLock
        Catch ex As Exception
            Dim _m = Encoding.Unicode.GetBytes(ex.Message)
            ' Every failure is sent with the same error number 50000 and SQLite's message text, so
            ' SqlException.Number is always 50000 here, not the number SQL Server would give.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + _m.Length)) : w.Write(50000) : w.Write(CShort(&H1001))
            w.Write(CShort(ex.Message.Length)) : w.Write(_m) : w.Write(CShort(0)) : w.Write(1)
            Done(w, 2, 0)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ' One RPC parameter: TYPE_INFO, then the value.
    Function Wartosc(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        If t = &HE7 Then ' nvarchar (0xFFFF = max, sent as PLP chunks)
            Dim _Max = r.ReadUInt16()
            r.ReadBytes(5)
            Dim b As Byte()
            If _Max = &HFFFF Then
                If r.ReadInt64() = -1 Then Return DBNull.Value
                Dim _ms As New MemoryStream
                Do
                    Dim n = r.ReadInt32()
                    If n = 0 Then Exit Do
                    _ms.Write(r.ReadBytes(n), 0, n)
                Loop
                b = _ms.ToArray()
            Else
                Dim n = r.ReadUInt16()
                If n = &HFFFF Then Return DBNull.Value
                b = r.ReadBytes(n)
            End If
            Return Encoding.Unicode.GetString(b)
        ElseIf t = &H22 Then ' image
            r.ReadInt32()
            Dim n = r.ReadInt32()
            If n = -1 Then Return DBNull.Value
            Return r.ReadBytes(n)
        End If
        r.ReadByte()
        Dim _Skala As Byte = 0
        If t = &H6C Then r.ReadByte() : _Skala = r.ReadByte()
        Dim _Dl = r.ReadByte()
        If _Dl = 0 Then Return DBNull.Value
        Dim _b = r.ReadBytes(_Dl)
        If t = &H6C Then ' numeric (a Decimal): sign byte, then the magnitude
            ReDim Preserve _b(16)
            Return CDbl(New Decimal(BitConverter.ToInt32(_b, 1), BitConverter.ToInt32(_b, 5), BitConverter.ToInt32(_b, 9), _b(0) = 0, _Skala))
        End If
        Select Case _Dl ' INTN
            Case 1 : Return CInt(_b(0))
            Case 2 : Return BitConverter.ToInt16(_b, 0)
            Case 4 : Return BitConverter.ToInt32(_b, 0)
        End Select
        Return BitConverter.ToInt64(_b, 0)
    End Function

    ' The kind of a value: 0 null, 1 integer, 2 float, 3 bytes, 4 text.
    Function Rodzaj(v As Object) As Integer
        Dim c = Type.GetTypeCode(v.GetType())
        If c = TypeCode.DBNull Then Return 0
        If TypeOf v Is Byte() Then Return 3
        If c >= TypeCode.Single And c <= TypeCode.Decimal Then Return 2
        If c >= TypeCode.SByte And c <= TypeCode.UInt64 Then Return 1
        Return 4
    End Function

    ' One result set: COLMETADATA with each column's type taken from its values, the rows, DONE (more).
    Sub Zestaw(w As BinaryWriter, nazwy As String(), wiersze As List(Of Object()))
        Dim k = nazwy.Length
        Dim _Rodz(k - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CShort(k))
        For i = 0 To k - 1
            For Each o In wiersze : _Rodz(i) = Math.Max(_Rodz(i), Rodzaj(o(i))) : Next
            If _Rodz(i) = 0 Then _Rodz(i) = 4
            w.Write(0) : w.Write(CShort(9))
            w.Write(H({"", "2608", "6d08", "a5ffff", "e7ffff0904d00034"}(_Rodz(i))))
            w.Write(CByte(nazwy(i).Length)) : w.Write(Encoding.Unicode.GetBytes(nazwy(i)))
        Next
        For Each o In wiersze
            w.Write(CByte(&HD1))
            For i = 0 To k - 1
                Dim v = o(i)
                If IsDBNull(v) Then
                    If _Rodz(i) < 3 Then w.Write(CByte(0)) Else w.Write(-1L)
                ElseIf _Rodz(i) = 1 Then
                    ' Integers are always sent as 8-byte values and any float or decimal as a
                    ' Double. A reader therefore gets Int64 or Double where SQL Server would give
                    ' the column's declared type.
                    w.Write(CByte(8)) : w.Write(CLng(v))
                ElseIf _Rodz(i) = 2 Then
                    w.Write(CByte(8)) : w.Write(CDbl(v))
                Else ' PLP: total length, one chunk, terminator
                    Dim b = If(_Rodz(i) = 3, CType(v, Byte()), Encoding.Unicode.GetBytes(v.ToString()))
                    w.Write(CLng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                End If
            Next
        Next
        Done(w, &H11, wiersze.Count)
    End Sub

    ' T-SQL to SQLite outside string literals: N'..' -> '..', @@IDENTITY -> last_insert_rowid().
    Function Tlumacz(s As String) As String
        Dim b As New StringBuilder, _wTekscie = False, i = 0
        While i < s.Length
            Dim c = s(i)
            If c = "'"c Then _wTekscie = Not _wTekscie
            If Not _wTekscie Then
                If c = "N"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) Or s(i - 1) = "_"c)) Then
                    i += 1 : Continue While
                End If
                If String.Compare(s, i, "@@IDENTITY", 0, 10, True) = 0 Then
                    b.Append("last_insert_rowid()") : i += 10 : Continue While
                End If
            End If
            b.Append(c) : i += 1
        End While
        Return b.ToString()
    End Function

    ' The batch "DECLARE .. EXEC @r = [CDN].[TwrGrupyAdd] .. SELECT @GidNumer .. SELECT 'Return Value'": creates each
    ' level of @sciezka that is missing and answers the deepest group's id, then Return Value 0.
    Sub Procedura(w As BinaryWriter, m As Match)
        Dim a As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each x As Match In Regex.Matches(m.Groups(2).Value, "@(\w+)\s*=\s*(?:N?'((?:[^']|'')*)'|(-?\d+))")
            a(x.Groups(1).Value) = x.Groups(2).Value.Replace("''", "'") & x.Groups(3).Value
        Next
        Dim _Id As Long = 0
        For Each _Seg In a("sciezka").Split("\"c)
            If _Seg.Trim() <> "" Then _Id = Grupa(_Id, _Seg.Trim())
        Next
        Zestaw(w, {"@GidNumer"}, New List(Of Object()) From {New Object() {_Id}})
        Zestaw(w, {"Return Value"}, New List(Of Object()) From {New Object() {0L}})
        Done(w, 0, 0)
    End Sub

    ' Finds the group under parent o with this name, else creates it (its code is the name too); returns its id.
    Function Grupa(o As Long, nazwa As String) As Long
        Using c = Polecenie("SELECT TwG_GIDNumer FROM CDN.TwrGrupy WHERE TwG_GrONumer = @o AND TwG_Nazwa = @n")
            c.Parameters.AddWithValue("@o", o)
            c.Parameters.AddWithValue("@n", nazwa)
            Dim r = c.ExecuteScalar()
            If r IsNot Nothing AndAlso Not IsDBNull(r) Then Return CLng(r)
            c.CommandText = "INSERT INTO CDN.TwrGrupy(TwG_GrONumer, TwG_Kod, TwG_Nazwa) VALUES(@o, @n, @n); SELECT last_insert_rowid()"
            Return CLng(c.ExecuteScalar())
        End Using
    End Function
End Class
