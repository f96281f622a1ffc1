Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports JK_Bibliotekax_4
Imports Npgsql

''' <summary>The window's jobs through Form1, against the stand-in database (stubs/baza.sh), under Xvfb.
''' Each test starts from empty settings and its own working folder; its products have ids from 900.</summary>
Public Class Form1Testy
    Implements IDisposable

    ''' <summary>
    ''' Same text as the default of the "Połączenie z bazą danych" setting that Form_Pusta
    ''' registers, so Sql below reaches the database the form itself opens, over its own
    ''' connections.
    ''' </summary>
    Private Const POLACZENIE As String = "Host=localhost;Database=optima;Username=optima;Password=optima"
    ''' <summary>
    ''' Written to "Filtr SQL towarów" for every test, so an export sees only active shop products
    ''' with ids from 900 and ignores any other rows in the database.
    ''' </summary>
    Private Const FILTR As String = " Twr_NieAktywny = 0 and Twes_Udostepnij = 1 and Twr_TwrId >= 900 "
    ''' <summary>
    ''' Every form made by Nowa_Forma is kept here so that Dispose can close it after the test;
    ''' xUnit builds a new instance of this class for each test.
    ''' </summary>
    Private ReadOnly _Formy As New List(Of Form1)

    Public Sub New()
        ' Polish regional settings, whose decimal separator is a comma: the XML must still have dots.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("pl-PL")
        ' The test host has no entry assembly, so the library names its settings key after itself.
        Using pom_klucz As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\" & GetType(Form_Pusta).Assembly.GetName.Name)
            ' Removing every value makes each test start with no settings; the defaults come back
            ' when a new form's constructor registers its parameters through AddNew.
            For Each pom_nazwa As String In pom_klucz.GetValueNames
                pom_klucz.DeleteValue(pom_nazwa)
            Next
        End Using
        ' On this platform the backslash paths the form writes, such as "c:\JK_XML2IaI\LIGHT.xml",
        ' are plain file names, so they land in this fresh folder; the test at 386 lists them with
        ' GetFiles(".").
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
        ' Clears the rows of earlier tests from each table these tests fill, so they cannot add to
        ' this test's export or clash with its inserts.
        Sql("DELETE FROM cdn.Towary WHERE Twr_TwrId >= 900; DELETE FROM cdn.TwrJezykObcy WHERE TwrJ_TwrID >= 900; DELETE FROM cdn.TwrESklep WHERE Twes_TwrID >= 900; DELETE FROM cdn.TwrCeny WHERE TwC_TwrID >= 900; DELETE FROM cdn.TwrIlosci WHERE TwI_TwrId >= 900; DELETE FROM cdn.TwrAtrybuty WHERE TwA_TwrId >= 900; DELETE FROM cdn.DaneBinarne WHERE DAB_DABID >= 900")
        ' Set after the key is cleared, since clearing would remove it.
        Rejestr_Zapisz("Filtr SQL towarów", FILTR, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pom_forma As Form1 In _Formy
            pom_forma.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call and returns the first column of the first row; the
    ''' values bind in order to $1, $2 and so on, because the parameters have no names.
    ''' </summary>
    Private Function Sql(ByVal tekst As String, ByVal ParamArray wartosci() As Object) As Object
        Using pom_pol As New NpgsqlConnection(POLACZENIE), pom_cmd As New NpgsqlCommand(tekst, pom_pol)
            For Each pom_wartosc As Object In wartosci
                pom_cmd.Parameters.Add(New NpgsqlParameter With {.Value = pom_wartosc})
            Next
            pom_pol.Open()
            Return pom_cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>A product sold in the shop (group 100): net 10, gross 12.3 (numbers 1 and 5), previous 9 and 11 (numbers 2 and 6).</summary>
    Private Sub Dodaj_Towar(ByVal id As Integer, ByVal waga As Object, Optional ByVal nieAktywny As Integer = 0)
        ' One statement fills four tables through data-modifying WITH parts; $1 is the id, $2 the
        ' weight, where Nothing becomes SQL NULL, and $3 the inactive flag, so product 901 is
        ' named "Nazwa 901".
        Sql("WITH t AS (INSERT INTO cdn.Towary VALUES ($1, 'T', $3, 1, 8, $2, 'Opis & ""x""', '590', 'kg')), " &
            "j AS (INSERT INTO cdn.TwrJezykObcy VALUES ($1, 1, 1, 'Nazwa ' || $1, '<p>opis</p>')), " &
            "e AS (INSERT INTO cdn.TwrESklep VALUES ($1, 100, 1, 3)) " &
            "INSERT INTO cdn.TwrCeny VALUES ($1, 1, 10), ($1, 5, 12.3), ($1, 2, 9), ($1, 6, 11)", id, If(waga, DBNull.Value), nieAktywny)
    End Sub

    ''' <summary>
    ''' Showing the form raises its Load, which the tests below rely on for its start-up work, such
    ''' as the database function at 342 and the settings at 460.
    ''' </summary>
    Private Function Nowa_Forma() As Form1
        Dim pom_forma As New Form1
        _Formy.Add(pom_forma)
        pom_forma.Show()
        Return pom_forma
    End Function

    Private Sub Tik(ByVal forma As Form1)
        ' Timer.OnTick is protected, so reflection raises Tick at once on the test thread, without
        ' waiting for the interval.
        GetType(Timer).GetMethod("OnTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(forma.Timer1, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub Start_tworzy_funkcje_stanow_tylko_gdy_jej_nie_ma()
        ' The function is dropped before the view because it returns rows of the view's type;
        ' Przetlumacz_SQL turns the inline function into this pair of the same name.
        Sql("DROP FUNCTION IF EXISTS dbo.JK_Dostepne_MagTwr; DROP VIEW IF EXISTS dbo.JK_Dostepne_MagTwr")
        Nowa_Forma()
        Dim pom_id As Object = Sql("SELECT object_id('dbo.JK_Dostepne_MagTwr')")
        ' A DBNull here, meaning the object is absent, fails this check.
        Assert.IsType(Of Integer)(pom_id)
        Nowa_Forma()
        ' An equal id after the second start shows that the function was not dropped and created
        ' again.
        Assert.Equal(pom_id, Sql("SELECT object_id('dbo.JK_Dostepne_MagTwr')"))
    End Sub

    <Fact>
    Public Sub Eksport_stanow_pisze_LIGHT_i_log()
        Dodaj_Towar(901, 2.5)
        Dodaj_Towar(902, Nothing)
        ' Product 903 is inactive, so the filter leaves it out, which 371 checks.
        Dodaj_Towar(903, 1, 1)
        ' For 901 the expected quantity at 368 is 6: the latest warehouse-1 entry not after now,
        ' so the older 4, the future 50 and warehouse 2's 70 must all be ignored.
        Sql("INSERT INTO cdn.TwrIlosci (TwI_TwrId, TwI_MagId, TwI_Data, TwI_Ilosc) VALUES (901, 1, now() - interval '10 days', 4), (901, 1, now() - interval '1 day', 6), (901, 1, now() + interval '5 days', 50), (901, 2, now(), 70)")
        Rejestr_Zapisz("Magazyn ID IaI", "7", False)
        ' Price numbers 6 and 2 hold 11 and 9, which the test expects as the srp and strikethrough
        ' prices, while numbers 5 and 1 give the current 12.3 and 10.
        Rejestr_Zapisz("LP poprzedniej ceny brutto", "6", False)
        Rejestr_Zapisz("LP poprzedniej ceny netto", "2", False)
        Dim pom_forma As Form1 = Nowa_Forma()
        pom_forma.CheckBox_StockLight.Checked = True
        ' The checks below run right after the click, so they expect the export to finish before
        ' PerformClick returns.
        pom_forma.Button_Eksportuj.PerformClick()

        Dim pom_bajty() As Byte = File.ReadAllBytes("c:\JK_XML2IaI\LIGHT.xml")
        ' The first byte must be "<", so no byte order mark may come before the XML.
        Assert.Equal(Asc("<"), CInt(pom_bajty(0)))
        Dim pom_xml As String = Text.Encoding.UTF8.GetString(pom_bajty)
        Assert.Contains("<offer file_format=""IOF"" version=""2.6""", pom_xml)
        ' Elements are expected to be separated by a bare CR, and 12.3 to keep its dot although
        ' the culture set at 292 uses a comma.
        Assert.Contains("<product id=""901"" vat=""8"">" & vbCr & "<price gross=""12.3"" net=""10""/>" & vbCr & "<srp gross=""11"" net=""9""/>" & vbCr & "<strikethrough_price gross=""11"" net=""9""/>", pom_xml)
        Assert.Contains("<size id=""U"" code=""901_U"" weight=""2.5"">", pom_xml)
        Assert.Contains("<stock id=""7"" quantity=""6""/>", pom_xml)
        ' A product with no weight and no stock rows is expected to give weight 0 and quantity 0.
        Assert.Contains("<size id=""U"" code=""902_U"" weight=""0"">", pom_xml)
        Assert.Contains("<stock id=""7"" quantity=""0""/>", pom_xml)
        Assert.DoesNotContain("903", pom_xml)
        Dim pom_log As String = File.ReadAllText("c:\JK_LOG\LOG.txt")
        ' The $ anchor requires these two lines to end the log, so nothing is written after the
        ' end message.
        Assert.Matches("Generowanie pliku\(ów\) XML\.\.\.\r?\n.* ; Zakończono eksport danych\.\r?\n$", pom_log)
    End Sub

    <Fact>
    Public Sub Wersja_demo_eksportuje_10_towarow_a_Tak_dodaje_date_do_nazwy()
        ' Eleven products, while the demo mode set in the library allows ten, which 388 checks.
        For pom_id As Integer = 901 To 911
            Dodaj_Towar(pom_id, 1)
        Next
        ' The mixed case checks that "Tak" is matched regardless of case.
        Rejestr_Zapisz("Czy dodać do nazwy pliku datę i godzinę <Tak/Nie>", "tAK", False)
        Dim pom_forma As Form1 = Nowa_Forma()
        pom_forma.CheckBox_StockLight.Checked = True
        pom_forma.Button_Eksportuj.PerformClick()

        ' Single fails unless exactly one XML file exists, so no undated LIGHT.xml may be written
        ' beside the dated one.
        Dim pom_plik As String = Directory.GetFiles(".", "*.xml").Single
        Assert.Matches("c:\\JK_XML2IaI\\LIGHT_\d{4}-\d\d-\d\d_\d\d\.\d\d\.\d\d\.xml$", pom_plik)
        Assert.Equal(10, Regex.Matches(File.ReadAllText(pom_plik), "<product ").Count)
    End Sub

    <Fact>
    Public Sub Eksport_towarow_pisze_FULL_ze_zdjeciem()
        Dodaj_Towar(901, 1)
        ' A 5 by 2 PNG stored under a .jpg name; the test expects the export to write it as a real
        ' JPEG (414) and to report its size 5 by 2 and the MD5 of the written file.
        Using pom_obraz As New Bitmap(5, 2), pom_strumien As New MemoryStream
            pom_obraz.Save(pom_strumien, Imaging.ImageFormat.Png)
            Sql("INSERT INTO cdn.DaneBinarne VALUES (901, 'foto901.jpg', $1)", pom_strumien.ToArray)
        End Using
        Sql("INSERT INTO cdn.TwrAtrybuty VALUES (901, 901)")
        Dim pom_forma As Form1 = Nowa_Forma()
        pom_forma.CheckBox_StockLight.Checked = True
        pom_forma.CheckBox_Full.Checked = True
        pom_forma.Button_Eksportuj.PerformClick()

        Dim pom_xml As String = File.ReadAllText("c:\JK_XML2IaI\FULL.xml")
        Dim pom_daty As Match = Regex.Match(pom_xml, "version=""3.0"" generated_by="".*?"" generated=""(.*?)"" expires=""(.*?)""")
        ' The expiry date must be exactly 30 days after the generation date.
        Assert.Equal(30.0, (Date.Parse(pom_daty.Groups(2).Value) - Date.Parse(pom_daty.Groups(1).Value)).TotalDays)
        Assert.Contains("<producer id=""1"" name=""Kowalski &amp; &quot;Syn&quot;""/>" & vbCr & "<category id=""100"" name=""Narzędzia""/>", pom_xml)
        Assert.Contains("<name xml:lang=""pol""><![CDATA[Nazwa 901]]></name>", pom_xml)
        ' The text is expected entity-escaped even inside CDATA.
        Assert.Contains("<short_desc xml:lang=""pol""><![CDATA[Opis &amp; &quot;x&quot;]]></short_desc>", pom_xml)
        ' Two spaces between the attributes are part of the expected text.
        Assert.Contains("<price gross=""12.3""  net=""10""/>", pom_xml)
        Assert.Contains("<size available=""3"" id=""U""", pom_xml)
        Assert.Contains("<image url=""c:\foto\foto901.jpg"" changed=", pom_xml)
        Assert.Contains(" hash=""" & MD5_File_Sum_Create("c:\foto\foto901.jpg") & """ width=""5"" height=""2""/>", pom_xml)
        Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, Image.FromFile(Path.GetFullPath("c:\foto\foto901.jpg")).RawFormat.Guid)
        ' The status window made by Form_Status_Dodaj_Opis has its ListBox as its only control;
        ' its last three lines are compared.
        Dim pom_status As ListBox = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Status").Controls(0)
        Assert.Equal({"Rozpoczynam eksport...", "eksportuję towar: Nazwa 901", "Zakończono eksport."}, pom_status.Items.Cast(Of String).Skip(pom_status.Items.Count - 3))
        ' After the export the FULL choice is expected to be cleared while LIGHT stays checked.
        Assert.False(pom_forma.CheckBox_Full.Checked)
        Assert.True(pom_forma.CheckBox_StockLight.Checked)
    End Sub

    <Fact>
    Public Sub Brak_towarow_nie_pisze_pliku()
        ' A condition no row meets, so the export finds no products.
        Rejestr_Zapisz("Filtr SQL towarów", "1 = 0", False)
        Dim pom_forma As Form1 = Nowa_Forma()
        pom_forma.CheckBox_StockLight.Checked = True
        pom_forma.CheckBox_Full.Checked = True
        pom_forma.Button_Eksportuj.PerformClick()

        Assert.Empty(Directory.GetFiles(".", "*.xml"))
        ' The two messages are expected with no line break between them.
        Assert.EndsWith("Zakończono eksport danych.Brak danych do eksportu." & vbNewLine, File.ReadAllText("c:\JK_LOG\LOG.txt"))
        ' The status label and progress bar must be back in their idle state even though nothing
        ' was exported.
        Assert.Equal("Oczekiwanie na eksport...", pom_forma.TSL_Status.Text)
        Assert.False(pom_forma.TS_ProgressBar.Visible)
    End Sub

    <Fact>
    Public Sub Eksport_automatyczny_odlicza_minuty()
        Dodaj_Towar(901, 1)
        Dim pom_forma As Form1 = Nowa_Forma()
        pom_forma.CheckBox_StockLight.Checked = True
        pom_forma.CheckBox_Automat.Checked = True
        Assert.True(pom_forma.GroupBox1.Enabled And pom_forma.Timer1.Enabled)
        Assert.Equal("1", Rejestr_Odczytaj("Automat", False))
        pom_forma.NumericUpDown1.Value = 2
        Assert.Equal("2", Rejestr_Odczytaj("Interwal", False))
        ' The label text is compared as the form spells it.
        Assert.Equal("Kojejny eksport za 2 min.", pom_forma.Label_kolejne.Text)

        ' Two ticks bring the count only to 1 minute with no file; the third tick exports and
        ' starts the count again from 2.
        Tik(pom_forma)
        Tik(pom_forma)
        Assert.Equal("Kojejny eksport za 1 min.", pom_forma.Label_kolejne.Text)
        Assert.Empty(Directory.GetFiles(".", "*.xml"))
        Tik(pom_forma)
        Assert.True(File.Exists("c:\JK_XML2IaI\LIGHT.xml"))
        Assert.Equal("Kojejny eksport za 2 min.", pom_forma.Label_kolejne.Text)
        ' 60000 ms, so each tick stands for one minute.
        Assert.Equal(60000, pom_forma.Timer1.Interval)
    End Sub

    <Fact>
    Public Sub Ustawienia_przetrwaja_ponowny_start()
        Dim pom_forma As Form1 = Nowa_Forma()
        Assert.Equal(1D, pom_forma.NumericUpDown1.Value)
        ' Each registered parameter must have a stored value after start-up, as AddNew writes its
        ' default when it is missing.
        Assert.All(MyApp_Par_Dodatkowe.Lista, Sub(p) Assert.True(Rejestr_Czy_jest(p.Nazwa, False), p.Nazwa))
        Assert.Equal("c:\JK_XML2IaI", Rejestr_Odczytaj("Katalog na dysku", False))
        pom_forma.CheckBox_Automat.Checked = True
        pom_forma.NumericUpDown1.Value = 5
        pom_forma.CheckBox_StockLight.Checked = True
        pom_forma.Close()

        ' A new form must read the three values from the registry, since nothing carries over from
        ' the closed one.
        pom_forma = Nowa_Forma()
        Assert.Equal(5D, pom_forma.NumericUpDown1.Value)
        Assert.True(pom_forma.CheckBox_Automat.Checked And pom_forma.GroupBox1.Enabled)
        Assert.True(pom_forma.CheckBox_StockLight.Checked)
    End Sub

    <Fact>
    Public Sub Zminimalizowane_okno_znika_z_paska_i_wraca_z_zasobnika()
        Dim pom_forma As Form1 = Nowa_Forma()
        ' Pumps messages for the full second so that the window is shown before it is minimized.
        Czekaj(Function() False)
        pom_forma.WindowState = FormWindowState.Minimized
        Czekaj(Function() Not pom_forma.ShowInTaskbar)
        Assert.False(pom_forma.ShowInTaskbar)
        ' Under Mono, ShowInTaskbar recreates the window and Mono then reads it as Normal, so only the state is checked here.
        GetType(Form1).GetMethod("NotifyIcon1_MouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pom_forma, {pom_forma.NotifyIcon1, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
        Assert.Equal(FormWindowState.Normal, pom_forma.WindowState)
    End Sub

    ''' <summary>Lets the window manager and the window work until the condition holds, one second at most.</summary>
    Private Sub Czekaj(ByVal warunek As Func(Of Boolean))
        ' At most 50 rounds of 20 ms, about one second; the condition is checked before each pump,
        ' and a timeout raises nothing, so the caller's own assertion decides.
        For pom_i As Integer = 1 To 50
            If warunek() Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

End Class
