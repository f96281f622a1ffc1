' Stand-in for the maker's library JK_Bibliotekax_4, which is not available: only the members
' JK_XML2IaI calls. Settings live in the registry, the database is PostgreSQL (stubs/optima.sql).
Imports System.Text.RegularExpressions
Imports Npgsql

Public Module JK_Funkcje

    Public MyApp_Par_Dodatkowe As New Parametry_Dodatkowe
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    ' The licence check's stand-in always refuses, so the program always runs as the demo version.
    Public _Czy_Wersja_Demo As Boolean = True

    Private _Polaczenie As NpgsqlConnection
    Private _Form_Status As Form
    Private _ListBox_Status As ListBox

    ''' <summary>Opens the database of setting "Połączenie z bazą danych"; form.Tag tells whether it opened.</summary>
    Public Sub Ustal_Connection(ByVal forma As Form, ByVal moduly As String, ByVal pokazBlad As Boolean)
        Try
            _Polaczenie = New NpgsqlConnection(Rejestr_Odczytaj("Połączenie z bazą danych", False).ToString)
            _Polaczenie.Open()
            forma.Tag = True
        Catch ex As Exception
            forma.Tag = False
            If pokazBlad Then MessageBox.Show(ex.Message, forma.Text)
        End Try
    End Sub

    Public Function Tabela_Select(ByVal pola As String, ByVal zrodlo As String, ByVal warunek As String, ByVal sortowanie As String, ByVal pokazBlad As Boolean, ByVal czasOczekiwania As Integer) As DataTable
        Dim pom_sql As String = "SELECT " & pola & " FROM " & zrodlo
        If warunek.Trim <> "" Then pom_sql = pom_sql & " WHERE " & warunek
        If sortowanie.Trim <> "" Then pom_sql = pom_sql & " ORDER BY " & sortowanie
        Dim pom_tab As New DataTable
        Using pom_cmd As New NpgsqlCommand(Przetlumacz_SQL(pom_sql), _Polaczenie)
            pom_cmd.CommandTimeout = czasOczekiwania
            Call New NpgsqlDataAdapter(pom_cmd).Fill(pom_tab)
        End Using
        Return pom_tab
    End Function

    Public Sub Tabela_WykonajPolecenie(ByVal sql As String, ByVal pokazBlad As Boolean, ByVal czasOczekiwania As Integer)
        Using pom_cmd As New NpgsqlCommand(Przetlumacz_SQL(sql), _Polaczenie)
            pom_cmd.CommandTimeout = czasOczekiwania
            pom_cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Rewrites the T-SQL forms the program sends into PostgreSQL.</summary>
    Private Function Przetlumacz_SQL(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\[(\w+)\]", "$1")
        sql = Regex.Replace(sql, "@(\w+)", "$1")
        sql = Regex.Replace(sql, "CONVERT\s*\(\s*DATETIME\s*,\s*(.+?)\s*,\s*\d+\s*\)", "CAST($1 AS timestamp)", RegexOptions.IgnoreCase)
        ' top(n) becomes LIMIT n at the end of its own SELECT: before the first unmatched ")" or at the end.
        Dim pom_wzorTop As New Regex("\bTOP\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
        Dim pom_top As Match = pom_wzorTop.Match(sql)
        Do While pom_top.Success
            Dim pom_poziom As Integer = 0
            Dim pom_koniec As Integer = sql.Length
            For i As Integer = pom_top.Index + pom_top.Length To sql.Length - 1
                If sql(i) = "(" Then pom_poziom = pom_poziom + 1
                If sql(i) = ")" Then
                    If pom_poziom = 0 Then pom_koniec = i : Exit For
                    pom_poziom = pom_poziom - 1
                End If
            Next
            sql = sql.Substring(0, pom_top.Index) & sql.Substring(pom_top.Index + pom_top.Length, pom_koniec - pom_top.Index - pom_top.Length) & " LIMIT " & pom_top.Groups(1).Value & " " & sql.Substring(pom_koniec)
            pom_top = pom_wzorTop.Match(sql)
        Loop
        ' An inline table function becomes a view that carries its row type and a SQL function returning it.
        Dim pom_fun As Match = Regex.Match(sql, "CREATE\s+FUNCTION\s+([\w.]+)\s*\((.*?)\)\s*RETURNS\s+TABLE\s+(with\s+encryption\s+)?AS\s+RETURN\s*\((.*)\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If pom_fun.Success Then
            Dim pom_widok As String = pom_fun.Groups(4).Value
            For Each pom_parametr As String In pom_fun.Groups(2).Value.Split(",")
                Dim pom_czesci() As String = pom_parametr.Trim.Split(New Char() {" "c}, 2)
                pom_widok = Regex.Replace(pom_widok, "\b" & pom_czesci(0) & "\b", "CAST(NULL AS " & pom_czesci(1) & ")", RegexOptions.IgnoreCase)
            Next
            sql = "CREATE VIEW " & pom_fun.Groups(1).Value & " AS " & pom_widok & "; CREATE FUNCTION " & pom_fun.Groups(1).Value & "(" & pom_fun.Groups(2).Value & ") RETURNS SETOF " & pom_fun.Groups(1).Value & " LANGUAGE sql AS $$ " & pom_fun.Groups(4).Value & " $$"
        End If
        Return sql
    End Function

    ''' <summary>The program's one per-user settings key; the program passes czyGlobalnie = False only.</summary>
    Private Function Klucz() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\" & Application.ProductName)
    End Function

    Public Sub Rejestr_Zapisz(ByVal nazwa As String, ByVal wartosc As Object, ByVal czyGlobalnie As Boolean)
        Using pom_klucz As RegistryKey = Klucz()
            pom_klucz.SetValue(nazwa, CStr(wartosc))
        End Using
    End Sub

    ''' <summary>The stored text, or Nothing when the setting is absent.</summary>
    Public Function Rejestr_Odczytaj(ByVal nazwa As String, ByVal czyGlobalnie As Boolean) As Object
        Using pom_klucz As RegistryKey = Klucz()
            Return pom_klucz.GetValue(nazwa)
        End Using
    End Function

    Public Function Rejestr_Czy_jest(ByVal nazwa As String, ByVal czyGlobalnie As Boolean) As Boolean
        Return Rejestr_Odczytaj(nazwa, czyGlobalnie) IsNot Nothing
    End Function

    Public Function Rejestr_Odczytaj_DopiszJakNieMa(ByVal nazwa As String, ByVal domyslna As Object) As Object
        If Not Rejestr_Czy_jest(nazwa, False) Then Rejestr_Zapisz(nazwa, domyslna, False)
        Return Rejestr_Odczytaj(nazwa, False)
    End Function

    ''' <summary>Appends the line to the file (LOG.txt when "") in the folder held by setting parametrFolderu.</summary>
    Public Sub LOG_Zapisz_do_LOGu(ByVal tekst As String, ByVal plik As String, ByVal parametrFolderu As String)
        If plik = "" Then plik = "LOG.txt"
        IO.File.AppendAllText(JK_LastChar(Rejestr_Odczytaj(parametrFolderu, False).ToString.Trim, "\") & plik, tekst & vbNewLine)
    End Sub

    ''' <summary>Adds the line to the status window, opened on first use. The program passes only False, "", False, False after it.</summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal opis As String, ByVal p_2 As Boolean, ByVal p_3 As String, ByVal p_4 As Boolean, ByVal p_5 As Boolean)
        If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then
            _Form_Status = New Form With {.Text = "Status", .Size = New Size(400, 300)}
            _ListBox_Status = New ListBox With {.Dock = DockStyle.Fill}
            _Form_Status.Controls.Add(_ListBox_Status)
            _Form_Status.Show()
        End If
        _ListBox_Status.Items.Add(opis)
        _ListBox_Status.TopIndex = _ListBox_Status.Items.Count - 1
        _Form_Status.Refresh()
    End Sub

    Public Function JK_LastChar(ByVal tekst As String, ByVal znak As String) As String
        Return IIf(tekst.EndsWith(znak), tekst, tekst & znak)
    End Function

    Public Function JK_Null(ByVal wartosc As Object, ByVal domyslna As Object) As Object
        Return IIf(wartosc Is Nothing OrElse IsDBNull(wartosc), domyslna, wartosc)
    End Function

    ''' <summary>Encodes the text: its UTF-8 bytes XOR the key's, in Base64. Only encoding is called.</summary>
    Public Function JK_Kr(ByVal tekst As String, ByVal kodowac As Boolean, ByVal klucz As String) As String
        Dim pom_bajty() As Byte = Text.Encoding.UTF8.GetBytes(tekst)
        Dim pom_klucz() As Byte = Text.Encoding.UTF8.GetBytes(klucz & "JK")
        For i As Integer = 0 To pom_bajty.Length - 1
            pom_bajty(i) = pom_bajty(i) Xor pom_klucz(i Mod pom_klucz.Length)
        Next
        Return Convert.ToBase64String(pom_bajty)
    End Function

    Public Function MD5_File_Sum_Create(ByVal sciezka As String) As String
        Using pom_md5 = Security.Cryptography.MD5.Create(), pom_plik = IO.File.OpenRead(sciezka)
            Return BitConverter.ToString(pom_md5.ComputeHash(pom_plik)).Replace("-", "").ToLower
        End Using
    End Function

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Module

''' <summary>The program's additional parameters: each has its default written to the registry and is edited in the options view.</summary>
Public Class Parametry_Dodatkowe

    Public Class Parametr
        Public Nazwa As String
        Public Opis As String
        Public Wartosci() As String
    End Class

    Public ReadOnly Lista As New List(Of Parametr)

    Public Sub AddNew(ByVal nazwa As String, ByVal domyslna As String, ByVal opis As String, ByVal wartosci() As String, ByVal p_5 As Object)
        Lista.RemoveAll(Function(p) p.Nazwa = nazwa)
        Lista.Add(New Parametr With {.Nazwa = nazwa, .Opis = opis, .Wartosci = wartosci})
        Rejestr_Odczytaj_DopiszJakNieMa(nazwa, domyslna)
    End Sub

End Class
