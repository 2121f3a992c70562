' Stand-in for Optima's COM API: only what Form1 calls, writing to the company database through SqlClient.
Namespace CDNBase
    Public Class Application
        Public HASPErrorDesc As String = "Nie znaleziono klucza HASP z licencją."

        Public Sub LockApp(a As Integer, b As Integer)
        End Sub

        Public Sub UnlockApp()
        End Sub

        ' serwer.txt of the Optima folder (the current directory) holds the connection string without the database.
        Public Function Login(_Operator As String, _Haslo As String, _Firma As String) As ILogin
            ' _Operator and _Haslo are ignored and nothing is checked, so any operator gets a
            ' session, and the company name only picks the database CDN_<name>. Optima's Login, by
            ' contrast, authenticates the operator.
            Return New Logowanie With {.Polaczenie = IO.File.ReadAllText("serwer.txt").Trim & ";Initial Catalog=CDN_" & _Firma}
        End Function
    End Class

    Public Interface ILogin
        Function CreateSession() As AdoSession
    End Interface

    Friend Class Logowanie
        Implements ILogin
        Public Polaczenie As String

        Public Function CreateSession() As AdoSession Implements ILogin.CreateSession
            Return New AdoSession With {.Polaczenie = Polaczenie}
        End Function
    End Class

    Public Class AdoSession
        Friend Polaczenie As String
        Friend Towary As New List(Of CDNTwrb1.Towar)

        Public Function CreateObject(_ProgId As String, Optional _Filtr As Object = Nothing) As Object
            If _ProgId = "CDN.DefAtrybuty" Then Return Wczytaj(New CDNTwrb1.DefAtrybut, "SELECT DeA_DeAId AS ID, DeA_Kod, DeA_Format FROM CDN.DefAtrybuty WHERE " & _Filtr)
            Return New Kolekcja With {.Sesja = Me, .ProgId = _ProgId}
        End Function

        ' Writes every item of the session; afterwards only their plain fields remain to be written again.
        Public Sub Save()
            Dim _Pola = CDNTwrb1.Towar.Pola
            Using c = Polacz()
                For Each t In Towary
                    Dim p As New List(Of Object)
                    For Each n In _Pola
                        p.Add("@" & n) : p.Add(CallByName(t, n, CallType.Get))
                    Next
                    If t.ID = 0 Then
                        Wykonaj(c, "INSERT INTO CDN.Towary (Twr_" & String.Join(", Twr_", _Pola) & ") VALUES (@" & String.Join(", @", _Pola) & ")", p.ToArray)
                        t.ID = Wykonaj(c, "SELECT @@IDENTITY")
                    Else
                        p.Add("@ID") : p.Add(t.ID)
                        Wykonaj(c, "UPDATE CDN.Towary SET " & String.Join(", ", _Pola.Select(Function(n) "Twr_" & n & " = @" & n)) & " WHERE Twr_TwrId = @ID", p.ToArray)
                    End If
                    For Each k In t.Ceny.Lista.Values
                        Dim w = {"@t", t.ID, "@n", k.TwCNumer, "@w", k.Wartosc}
                        If Wykonaj(c, "SELECT COUNT(*) FROM CDN.TwrCeny WHERE TwC_TwrId = @t AND TwC_TwCNumer = @n", w) > 0 Then
                            Wykonaj(c, "UPDATE CDN.TwrCeny SET TwC_Wartosc = @w WHERE TwC_TwrId = @t AND TwC_TwCNumer = @n", w)
                        Else
                            Wykonaj(c, "INSERT INTO CDN.TwrCeny (TwC_TwrId, TwC_TwCNumer, TwC_Wartosc) VALUES (@t, @n, @w)", w)
                        End If
                    Next
                    For Each e In t.KodyKreskowe
                        Wykonaj(c, "INSERT INTO CDN.TwrEan (TwE_TwrId, TwE_EAN, TwE_JM, TwE_Domyslny) VALUES (@t, @e, @j, @d)", "@t", t.ID, "@e", e.EAN, "@j", e.JM, "@d", e.Domyslny)
                    Next
                    For Each a In t.Atrybuty
                        Wykonaj(c, "INSERT INTO CDN.TwrAtrybuty (TwA_TwrId, TwA_DeAId, TwA_DABID) VALUES (@t, @d, @b)", "@t", t.ID, "@d", a.DefAtrybut.ID, "@b", a.DABID)
                    Next
                    t.KodyKreskowe.Clear()
                    t.Atrybuty.Clear()
                Next
            End Using
        End Sub

        Private Function Polacz() As SqlClient.SqlConnection
            Dim c As New SqlClient.SqlConnection(Polaczenie)
            c.Open()
            Return c
        End Function

        ' p: parameter names and values in turn.
        Private Function Polecenie(c As SqlClient.SqlConnection, _Sql As String, p() As Object) As SqlClient.SqlCommand
            Dim k As New SqlClient.SqlCommand(_Sql, c)
            For i = 0 To p.Length - 1 Step 2
                k.Parameters.AddWithValue(p(i), p(i + 1))
            Next
            Return k
        End Function

        Private Function Wykonaj(c As SqlClient.SqlConnection, _Sql As String, ParamArray p() As Object) As Object
            Return Polecenie(c, _Sql, p).ExecuteScalar()
        End Function

        ' Fills the fields of o named like the columns (without the "Xxx_" prefix) from the first row; throws when there is none.
        Friend Function Wczytaj(o As Object, _Sql As String, ParamArray p() As Object) As Object
            Using c = Polacz(), r = Polecenie(c, _Sql, p).ExecuteReader()
                If Not r.Read() Then Throw New Exception("Nie znaleziono: " & _Sql)
                For i = 0 To r.FieldCount - 1
                    If Not r.IsDBNull(i) Then CallByName(o, Mid(r.GetName(i), InStr(r.GetName(i), "_") + 1), CallType.Let, r(i))
                Next
            End Using
            Return o
        End Function
    End Class

    ' What CreateObject gives for "CDN.Towary" and "CDN.Producenci".
    Public Class Kolekcja
        Friend Sesja As AdoSession, ProgId As String

        Public Function Item(_Filtr As String) As Object
            If ProgId = "CDN.Producenci" Then Return Sesja.Wczytaj(New OP_Twrb2Lib.Producent, "SELECT Prd_PrdId AS ID FROM CDN.Producenci WHERE " & _Filtr)
            Return Dodaj(Sesja.Wczytaj(New CDNTwrb1.Towar, "SELECT Twr_TwrId AS ID, Twr_" & String.Join(", Twr_", CDNTwrb1.Towar.Pola) & " FROM CDN.Towary WHERE " & _Filtr))
        End Function

        Public Function AddNew() As Object
            Return Dodaj(New CDNTwrb1.Towar)
        End Function

        Private Function Dodaj(t As CDNTwrb1.Towar) As CDNTwrb1.Towar
            t.Session = Sesja
            Sesja.Towary.Add(t)
            Return t
        End Function
    End Class
End Namespace

Namespace CDNTwrb1
    Public Interface ITowar
        Property Kod As String
        Property Session As CDNBase.AdoSession
        Property Atrybuty As Lista(Of TwrAtrybut)
    End Interface

    Public Class Towar
        Implements ITowar
        ' Fields written to CDN.Towary, named like its columns without "Twr_".
        Friend Shared Pola() As String = {"Kod", "Nazwa", "Opis", "Stawka", "Flaga", "StawkaZak", "FlagaZak", "JM", "WagaKG", "TwGGIDNumer", "PrdId", "ProducentKod"}
        Public ID, Flaga, FlagaZak, TwGGIDNumer, PrdID As Integer
        Public Stawka, StawkaZak, WagaKG As Decimal
        Public Nazwa As String = "", Opis As String = "", JM As String = "", ProducentKod As String = ""
        Public Ceny As New Ceny With {.Towar = Me}
        Public KodyKreskowe As New Lista(Of TwrEANClass)
        Public Property Kod As String = "" Implements ITowar.Kod
        Public Property Session As CDNBase.AdoSession Implements ITowar.Session
        Public Property Atrybuty As New Lista(Of TwrAtrybut) Implements ITowar.Atrybuty
    End Class

    Public Class Lista(Of T As New)
        Inherits List(Of T)

        Public Function AddNew() As T
            AddNew = New T
            Add(AddNew)
        End Function
    End Class

    Public Class Ceny
        Friend Towar As Towar, Lista As New Dictionary(Of Integer, Cena)

        ' _Filtr like "TwC_TwCNumer=5": the price with that number, read from the database when it is there.
        Public Function Item(_Filtr As String) As Cena
            Dim n As Integer = Val(Mid(_Filtr, InStr(_Filtr, "=") + 1))
            If Not Lista.ContainsKey(n) Then
                Lista(n) = New Cena With {.TwCNumer = n}
                If Towar.ID > 0 Then
                    Try
                        Towar.Session.Wczytaj(Lista(n), "SELECT TwC_Wartosc FROM CDN.TwrCeny WHERE TwC_TwrId = @t AND TwC_TwCNumer = @n", "@t", Towar.ID, "@n", n)
                    Catch ex As Exception
                    End Try
                End If
            End If
            Return Lista(n)
        End Function
    End Class

    Public Class Cena
        Public TwCNumer As Integer, Wartosc As Decimal
    End Class

    Public Class TwrEANClass
        Public EAN As String = "", JM As String = "", Domyslny As Integer
    End Class

    Public Class TwrAtrybut
        Public DefAtrybut As DefAtrybut, DABID As Integer
    End Class

    Public Class DefAtrybut
        Public ID, Format As Integer, Kod As String
    End Class
End Namespace

Namespace OP_Twrb2Lib
    Public Class Producent
        Public ID As Integer
    End Class
End Namespace
