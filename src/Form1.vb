' Exports goods from an ERP database in the CDN schema to offer XML files, either by hand or on a
' repeating countdown. The constructor registers the program's extra parameters, opens the
' connection and creates the stock function JK_Dostepne_MagTwr if it is missing. Form1_Load then
' restores settings from the registry. Eksport runs one SQL query that joins prices, stock and
' shop data for each item, and hands the resulting table to a light builder, a full builder, or
' both. Timer1_Tick counts __czas down and calls Eksport when it reaches zero, and Eksport then
' resets the counter.
Imports System.IO
Imports JK_Bibliotekax_4

Public Class Form1

    ''' <summary>
    ''' Countdown shown in Label_kolejne as minutes. Timer1_Tick decrements it, and Eksport and
    ''' NumericUpDown1 reset it to the interval.
    ''' </summary>
    Public __czas As Long
    ''' <summary>
    ''' Stays True until the end of Form1_Load. While it is True, the handlers that fire when
    ''' controls are set from the registry skip writing those values back, and Timer1_Tick does
    ''' nothing.
    ''' </summary>
    Public _load As Boolean = True

    ''' <summary>
    ''' Price numbers cached once in Form1_Load and pasted as text into the price subqueries of
    ''' Eksport. A change to the parameter takes effect only after the form is loaded again.
    ''' </summary>
    Private __CenaBrutto As String
    Private __CenaNetto As String
    Private __CenaBruttoP As String
    Private __CenaNettoP As String
    ''' <summary>
    ''' Folder where Przygotuj_Plik_XML2IaI_Full saves product images. The same path also becomes
    ''' the image url in the XML.
    ''' </summary>
    Private _Sciezka_Do_Foto As String

    ''' <summary>
    ''' The order matters: parameters are registered before Ustal_Connection, and the SQL function
    ''' is created only once a connection exists. If Tag is False after Ustal_Connection, End stops
    ''' the process before any query is run.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        '###################################
        'Dodtkowe parametry dostępne dla tego programu:
        MyApp_Par_Dodatkowe.AddNew("Katalog na dysku", "c:\JK_XML2IaI", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Domyślny kod rozmiaru", "U", "", Nothing, Nothing)
        ' These numbers are matched against TwC_TwCNumer in Eksport. With the defaults, gross
        ' prices come from price number 5 and net prices from price number 1.
        MyApp_Par_Dodatkowe.AddNew("LP ceny brutto", "5", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("LP ceny netto", "1", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("LP poprzedniej ceny brutto", "5", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("LP poprzedniej ceny netto", "1", "", Nothing, Nothing)
        ' The IaI warehouse id is written only as the stock id attribute. The next parameter is a
        ' different value: it is passed to JK_Dostepne_MagTwr as @MAG_ID.
        MyApp_Par_Dodatkowe.AddNew("Magazyn ID IaI", "0", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("ID magazynu dla stanów magazynowych", "1", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("ID sklepu w Optimie", "1", "", Nothing, Nothing)
        ' The filter is inserted verbatim inside parentheses in the WHERE clause of Eksport, so it
        ' must be valid SQL over the joined tables.
        MyApp_Par_Dodatkowe.AddNew("Filtr SQL towarów", " Twr_NieAktywny = 0 and Twes_Udostepnij = 1 ", "", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Ścieżka do zapisu plików zdjęć", "c:\foto", "", Nothing, Nothing)
        ' The fourth argument limits the choices to Tak and Nie. Both writers compare the value
        ' upper-cased against "TAK" before adding a timestamp to the file name.
        MyApp_Par_Dodatkowe.AddNew("Czy dodać do nazwy pliku datę i godzinę <Tak/Nie>", "Nie", "", {"Tak", "Nie"}, Nothing)

        TSMI_AutoStart.Visible = True

        '###################################
        _Wspolpraca_Z_Optima = True
        _Sprawdzac_Wersje = False
        Ustal_Connection(Me, "KB;KP", True)
        If Me.Tag = False Then
            End
        End If

        ' Looking the function up in sys.objects first keeps CREATE FUNCTION from failing with an
        ' existing-object error on every start after the first.
        Dim pom_tab As DataTable = Tabela_Select("*", "sys.objects", "object_id = OBJECT_ID(N'[dbo].[JK_Dostepne_MagTwr]') ", "", False, 0)
        If pom_tab.Rows.Count = 0 Then
            Dim strDDL As String = ""
            ' For one item, the function takes each warehouse's latest TwrIlosci row dated on or
            ' before @Data, limited to @MAG_ID. It returns Dostepne = Ilosc - Rezerwacje; for
            ' example, Ilosc 10 and Rezerwacje 3 give 7. Eksport reads only the Ilosc column.
            strDDL = strDDL & " CREATE FUNCTION [dbo].[JK_Dostepne_MagTwr](@Data varchar(50), @MAG_ID int, @TWR_ID int) " & vbNewLine
            strDDL = strDDL & " RETURNS TABLE with encryption" & vbNewLine
            strDDL = strDDL & " AS" & vbNewLine
            strDDL = strDDL & " RETURN " & vbNewLine
            strDDL = strDDL & " ("
            strDDL = strDDL & " SELECT  CDN.Towary.Twr_TwrId as TwrId, Magazyny.Mag_MagId as MagId, CDN.Towary.Twr_Kod as Kod, CDN.TwrIlosci.TwI_Ilosc - CDN.TwrIlosci.TwI_Rezerwacje AS "
            strDDL = strDDL & " Dostepne, CDN.TwrIlosci.TwI_Ilosc as Ilosc, CDN.TwrIlosci.TwI_Braki as Braki, CDN.TwrIlosci.TwI_Rezerwacje as Rezerwacje, CDN.TwrIlosci.TwI_Zamowienia "
            strDDL = strDDL & " as Zamowienia, Magazyny.Mag_Symbol as MagSymbol"
            ' The inner query groups by item and warehouse to get MAX(TwI_Data). The join back on
            ' item, warehouse and that date keeps exactly the snapshot row for each warehouse.
            strDDL = strDDL & " FROM         CDN.TwrIlosci INNER JOIN (SELECT TwrIlosci_1.TwI_TwrId AS IDTOWARU, TwrIlosci_1.TwI_MagId AS MAGID, MAX(TwrIlosci_1.TwI_Data) AS OSTDATA "
            strDDL = strDDL & " FROM CDN.TwrIlosci AS TwrIlosci_1 INNER JOIN CDN.Magazyny AS Magazyny_1 ON Magazyny_1.Mag_MagId = TwrIlosci_1.TwI_MagId WHERE (TwrIlosci_1.TwI_Data <= "
            strDDL = strDDL & " CONVERT(DATETIME, @Data, 102) and TwrIlosci_1.TwI_TwrId=@TWR_ID) GROUP BY TwrIlosci_1.TwI_TwrId, TwrIlosci_1.TwI_MagId) AS OSTSTANY ON OSTSTANY.IDTOWARU "
            strDDL = strDDL & " = CDN.TwrIlosci.TwI_TwrId AND OSTSTANY.OSTDATA = CDN.TwrIlosci.TwI_Data AND OSTSTANY.MAGID = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Magazyny AS Magazyny "
            strDDL = strDDL & " ON Magazyny.Mag_MagId = CDN.TwrIlosci.TwI_MagId INNER JOIN CDN.Towary ON CDN.TwrIlosci.TwI_TwrId = CDN.Towary.Twr_TwrId WHERE Mag_MagId=@MAG_ID"
            strDDL = strDDL & " )" & vbNewLine

            Tabela_WykonajPolecenie(strDDL, False, 0)
        End If
    End Sub


    ''' <summary>
    ''' Changing the interval restarts the countdown at once and stores it as Interwal. During load
    ''' the early exit keeps the registry value from being rewritten.
    ''' </summary>
    Private Sub NumericUpDown1_ValueChanged(sender As System.Object, e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If _load Then Exit Sub
        __czas = NumericUpDown1.Value
        Rejestr_Zapisz("Interwal", NumericUpDown1.Value, False)
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        Label_kolejne.Visible = True
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        _Czy_Wersja_Demo = _Czy_Wersja_Demo

        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."

        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        ' On first run Interwal defaults to 1, so the control always has a stored value to show.
        If Rejestr_Czy_jest("Interwal", False) = False Then
            Rejestr_Zapisz("Interwal", 1, False)
        End If
        NumericUpDown1.Value = Rejestr_Odczytaj("Interwal", False)
        __czas = NumericUpDown1.Value
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."


        ' Setting Checked here raises CheckBox_Automat_CheckedChanged. That enables Timer1 and
        ' GroupBox1, but it does not persist anything because _load is still True.
        CheckBox_Automat.Checked = Rejestr_Odczytaj("Automat", False) = 1
        ' A missing key is created as "0". Any stored value other than "0" checks the light
        ' export.
        CheckBox_StockLight.Checked = Rejestr_Odczytaj_DopiszJakNieMa("Automat_StockLight", "0").ToString.Trim <> "0"

        __CenaBrutto = Rejestr_Odczytaj("LP ceny brutto", False).ToString.Trim
        __CenaNetto = Rejestr_Odczytaj("LP ceny netto", False).ToString.Trim
        __CenaBruttoP = Rejestr_Odczytaj("LP poprzedniej ceny brutto", False).ToString.Trim
        __CenaNettoP = Rejestr_Odczytaj("LP poprzedniej ceny netto", False).ToString.Trim
        _Sciezka_Do_Foto = Rejestr_Odczytaj("Ścieżka do zapisu plików zdjęć", False).ToString.Trim
        ' Cleared last, so that every control change made above is treated as loading and not as a
        ' user edit.
        _load = False
    End Sub

    Private Sub Button_Eksportuj_Click(sender As System.Object, e As System.EventArgs) Handles Button_Eksportuj.Click
        Eksport()
    End Sub


    ''' <summary>
    ''' Runs one full export cycle and leaves the form waiting again. It is called from the button
    ''' and from Timer1_Tick.
    ''' </summary>
    Public Sub Eksport()
        Dim pom_folder As String

        Me.Refresh()
        TS_ProgressBar.Visible = True
        TSL_Status.Text = "Eksportuję ..."
        TSL_Status.Visible = True
        ' The timer is turned off for the whole export. The builders call Application.DoEvents,
        ' and with the timer on, a Tick could start a second Eksport inside the first.
        Timer1.Enabled = False
        Label_kolejne.Visible = False
        Application.DoEvents()

        ' The result is used as a direct prefix of the LIGHT and FULL file names.
        pom_folder = JK_LastChar(Rejestr_Odczytaj("Katalog na dysku", False).ToString.Trim, "\")
        LOG_Zapisz_do_LOGu(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Generowanie pliku(ów) XML...", "", "Ścieżka do plików LOG")

        Dim pom_MAG_ID_ND As String = Rejestr_Odczytaj("ID magazynu dla stanów magazynowych", False).ToString.Trim
        Dim pom_Filtr As String = Rejestr_Odczytaj("Filtr SQL towarów", False).ToString.Trim


        '###################################################################
        Dim pom_sql_raport_fields As String = ""
        ' Each subquery picks one TwrCeny value for the row's item and the configured price
        ' number, and isnull turns a missing price into 0. With __CenaBrutto = "5", the condition
        ' becomes TwC_TwCNumer = 5.
        pom_sql_raport_fields = pom_sql_raport_fields & "isnull((SELECT top(1) TwC_Wartosc FROM CDN.TwrCeny WHERE (TwC_TwrID = Twr_TwrID) AND (TwC_TwCNumer = " & __CenaBrutto & ")),0) as CenaBrutto, "
        pom_sql_raport_fields = pom_sql_raport_fields & "isnull((SELECT top(1) TwC_Wartosc FROM CDN.TwrCeny WHERE (TwC_TwrID = Twr_TwrID) AND (TwC_TwCNumer = " & __CenaNetto & ")),0) as CenaNetto, "
        pom_sql_raport_fields = pom_sql_raport_fields & "isnull((SELECT top(1) TwC_Wartosc FROM CDN.TwrCeny WHERE (TwC_TwrID = Twr_TwrID) AND (TwC_TwCNumer = " & __CenaBruttoP & ")),0) as CenaBruttoP, "
        pom_sql_raport_fields = pom_sql_raport_fields & "isnull((SELECT top(1) TwC_Wartosc FROM CDN.TwrCeny WHERE (TwC_TwrID = Twr_TwrID) AND (TwC_TwCNumer = " & __CenaNettoP & ")),0) as CenaNettoP, "
        ' The quantity is the Ilosc column from JK_Dostepne_MagTwr for the configured warehouse as
        ' of now. It is 0 when the item has no stock row there.
        pom_sql_raport_fields = pom_sql_raport_fields & "isnull((SELECT TOP (1) Ilosc FROM dbo.JK_Dostepne_MagTwr(GETDATE(), " & pom_MAG_ID_ND & ", CDN.Towary.Twr_TwrId) AS JK_Dostepne_MagTwr_1),0) AS Ilosc, "
        '###################################################################

        Dim pom_sql_raport_where As String = " (CDN.TwrGrupy.TwG_GIDTyp = - 16) AND (CDN.TwrGrupy.TwG_GrOTyp = - 16) AND (CDN.TwrJezykObcy.TwrJ_eSklepID = " & Rejestr_Odczytaj("ID sklepu w Optimie", False).ToString.Trim & ") AND (CDN.TwrJezykObcy.TwrJ_JezykID = 1) "


        ' In demo mode "top(10)" is put before the field list, limiting the export to ten rows.
        ' The computed columns come before "*", and both builders read them by name. The user
        ' filter and the fixed conditions each sit in their own parentheses, so an OR in the
        ' filter cannot escape its group.
        Dim pom_tabTWR As DataTable = Tabela_Select(IIf(_Czy_Wersja_Demo, " top(10) ", "") & pom_sql_raport_fields & " * ", "CDN.TwrGrupyJezykObcy RIGHT OUTER JOIN CDN.TwrGrupy ON CDN.TwrGrupyJezykObcy.TwGJ_TwGID = CDN.TwrGrupy.TwG_TwGID RIGHT OUTER JOIN CDN.Producenci RIGHT OUTER JOIN CDN.Towary ON CDN.Producenci.Prd_PrdId = CDN.Towary.Twr_PrdID LEFT OUTER JOIN CDN.TwrJezykObcy ON CDN.Towary.Twr_TwrId = CDN.TwrJezykObcy.TwrJ_TwrID LEFT OUTER JOIN CDN.TwrESklep ON CDN.Towary.Twr_TwrId = CDN.TwrESklep.Twes_TwrID ON CDN.TwrGrupy.TwG_GIDNumer = CDN.TwrESklep.Twes_TwGGIDNumer", " ( " & pom_Filtr & " ) and ( " & pom_sql_raport_where & " ) ", "", False, 0)
        If pom_tabTWR.Rows.Count > 0 Then
            TSL_Status.Text = "Eksportuję towary ..."
            ' Light and full are independent checks, so one run can write both files from the same
            ' table.
            If CheckBox_StockLight.Checked Then
                Dim pom_xml As String = Przygotuj_Plik_XML2IaI_StockLight(pom_tabTWR)
                If pom_xml.Trim <> "Brak towarów do eksportu!" Then
                    Dim UTFBezBOM As New System.Text.UTF8Encoding(False)
                    Dim w As System.IO.StreamWriter
                    ' The file is overwritten (append False) as UTF-8 without a byte order mark.
                    ' With the timestamp option it is named, for example,
                    ' LIGHT_2020-01-31_14.05.00.xml; otherwise it is named LIGHT.xml.
                    w = New System.IO.StreamWriter(pom_folder & "LIGHT" & IIf(Rejestr_Odczytaj("Czy dodać do nazwy pliku datę i godzinę <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", "_" & Format(Now, "yyyy-MM-dd_HH.mm.ss"), "") & ".xml", False, UTFBezBOM)
                    w.Write(pom_xml)
                    w.Flush()
                    w.Close()
                End If
            End If
            If CheckBox_Full.Checked Then
                Przygotuj_Plik_XML2IaI_Full(pom_tabTWR, pom_folder)
            End If
            NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych.", ToolTipIcon.Info)
            LOG_Zapisz_do_LOGu(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych.", "", "Ścieżka do plików LOG")
        Else
            NotifyIcon1.ShowBalloonTip(1500, Me.Text, "Zakończono eksport danych." & vbNewLine & vbNewLine & "Brak danych do eksportu.", ToolTipIcon.Info)
            LOG_Zapisz_do_LOGu(Format(Now, "yyyy-MM-dd HH:mm:ss") & " ; " & "Zakończono eksport danych.Brak danych do eksportu.", "", "Ścieżka do plików LOG")
        End If
        ' The full export is unchecked after every run, so it happens only on the run it was
        ' ticked for. The light export keeps its stored state.
        CheckBox_Full.Checked = False
        ' The timer restarts only in automatic mode, and then the countdown goes back to the full
        ' interval.
        Timer1.Enabled = CheckBox_Automat.Checked
        If CheckBox_Automat.Checked Then
            __czas = NumericUpDown1.Value
            Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
            Label_kolejne.Visible = True
        End If
        TS_ProgressBar.Visible = False
        TSL_Status.Visible = True
        TSL_Status.Text = "Oczekiwanie na eksport..."
    End Sub

    ''' <summary>
    ''' Tracing an interval of 2 from a reset: ticks show 2 and 1. The next tick finds 0, calls
    ''' Eksport (which resets the counter to 2), shows 2 and leaves 1. So after the first cycle, an
    ''' export runs on every third tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        If _load Then Exit Sub
        If __czas = 0 Then
            Eksport()
        End If
        Label_kolejne.Text = "Kojejny eksport za " & __czas & " min."
        __czas = __czas - 1
        Label_kolejne.Refresh()
    End Sub

    ''' <summary>
    ''' The group box and the timer follow the checkbox even during load. The value is stored as 1
    ''' or 0, which Form1_Load compares with 1.
    ''' </summary>
    Private Sub CheckBox_Automat_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_Automat.CheckedChanged
        GroupBox1.Enabled = CheckBox_Automat.Checked
        Timer1.Enabled = CheckBox_Automat.Checked
        If _load Then Exit Sub
        Rejestr_Zapisz("Automat", IIf(CheckBox_Automat.Checked, 1, 0), False)
    End Sub

    ''' <summary>
    ''' Minimizing removes the taskbar button, leaving only NotifyIcon1. Any other state shows the
    ''' button again.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As System.Object, e As System.EventArgs) Handles MyBase.SizeChanged
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = False
        Else
            Me.ShowInTaskbar = True
        End If
    End Sub

    ''' <summary>
    ''' Restoring to Normal raises SizeChanged, which puts the taskbar button back.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub GroupBox1_Enter(sender As System.Object, e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Builds the whole IOF 2.6 stock and price document in one string. Prices, VAT and quantities
    ''' are written with a dot as the decimal separator, whatever the regional settings.
    ''' </summary>
    Private Function Przygotuj_Plik_XML2IaI_StockLight(ByVal pom_tab_TWR As DataTable) As String
        Dim pom_TowarID As Integer = -1
        Dim pom_Stawka_VAT As Double = 23
        Dim pom_CenaBrutto As Double = 0
        Dim pom_CenaBruttoP As Double = 0
        Dim pom_CenaNetto As Double = 0
        Dim pom_CenaNettoP As Double = 0
        ' The registry value is converted implicitly to Integer, so a non-numeric setting throws
        ' here, before any XML is built.
        Dim pom_MAG_ID_IAI As Integer = Rejestr_Odczytaj("Magazyn ID IaI", False).ToString.Trim
        Dim pom_Ilosc As Double = 0
        Dim pom_Rozmiar As String = Rejestr_Odczytaj("Domyślny kod rozmiaru", False).ToString.Trim

        If pom_tab_TWR.Rows.Count > 0 Then
            Dim pom_wartosc As String = ""

            pom_wartosc = pom_wartosc & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCr
            pom_wartosc = pom_wartosc & "<offer file_format=""IOF"" version=""2.6"" generated_by=""Example Soft Jan Nowak JK_XML2IaI"" generated=""" & Format(Now, "yyyy-MM-dd HH:mm:ss") & """>" & vbCr
            pom_wartosc = pom_wartosc & "<products currency=""PLN"">" & vbCr

            ' Every row becomes one product with a single size. A DBNull in a cast field other
            ' than Twr_WagaKG throws, because only the weight goes through JK_Null with a default
            ' of 0.
            For Each _row_TWR As DataRow In pom_tab_TWR.Rows

                pom_TowarID = _row_TWR.Item("Twr_TwrID")
                pom_Stawka_VAT = _row_TWR.Item("Twr_Stawka")
                Dim pom_Waga As Double = JK_Null(_row_TWR.Item("Twr_WagaKG"), 0)
                pom_CenaBrutto = _row_TWR.Item("CenaBrutto")
                pom_CenaNetto = _row_TWR.Item("CenaNetto")
                pom_CenaBruttoP = _row_TWR.Item("CenaBruttoP")
                pom_CenaNettoP = _row_TWR.Item("CenaNettoP")
                pom_Ilosc = _row_TWR.Item("Ilosc")

                ' The product id is the item's Twr_TwrID, so ids stay stable between exports.
                pom_wartosc = pom_wartosc & "<product id=""" & pom_TowarID & """ vat=""" & XmlConvert.ToString(pom_Stawka_VAT) & """>" & vbCr

                pom_wartosc = pom_wartosc & "<price gross=""" & XmlConvert.ToString(pom_CenaBrutto) & """ net=""" & XmlConvert.ToString(pom_CenaNetto) & """/>" & vbCr
                pom_wartosc = pom_wartosc & "<srp gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr

                If pom_CenaBruttoP > -1 Then
                    pom_wartosc = pom_wartosc & "<strikethrough_price gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr
                End If

                pom_wartosc = pom_wartosc & "<sizes>" & vbCr
                ' The size code joins the item id and the default size, so item 1234 with size U
                ' gets code 1234_U.
                pom_wartosc = pom_wartosc & "<size id=""" & pom_Rozmiar & """ code=""" & pom_TowarID & "_" & pom_Rozmiar & """ weight=""" & XmlConvert.ToString(pom_Waga) & """>" & vbCr

                pom_wartosc = pom_wartosc & "<price gross=""" & XmlConvert.ToString(pom_CenaBrutto) & """ net=""" & XmlConvert.ToString(pom_CenaNetto) & """/>" & vbCr
                pom_wartosc = pom_wartosc & "<srp gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr
                pom_wartosc = pom_wartosc & "<strikethrough_price gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr

                pom_wartosc = pom_wartosc & "<stock id=""" & pom_MAG_ID_IAI & """ quantity=""" & XmlConvert.ToString(pom_Ilosc) & """/>" & vbCr
                pom_wartosc = pom_wartosc & "</size>" & vbCr
                pom_wartosc = pom_wartosc & "</sizes>" & vbCr
                pom_wartosc = pom_wartosc & "</product>" & vbCr
                ' DoEvents keeps the window repainting while a large table is turned into one
                ' string.
                Application.DoEvents()
            Next
            pom_wartosc = pom_wartosc & "</products>" & vbCr
            pom_wartosc = pom_wartosc & "</offer>" & vbCr
            Return pom_wartosc
        Else
            ' Eksport compares its result with this exact text to decide whether to write the
            ' LIGHT file.
            Return "Brak towarów do eksportu!"
        End If
    End Function

    ''' <summary>
    ''' Unlike the light builder, this one streams to FULL.xml: the header is written first, then
    ''' each product is written and flushed. Only one product's text is held in memory at a time. It
    ''' also extracts images to disk as it goes.
    ''' </summary>
    Private Function Przygotuj_Plik_XML2IaI_Full(ByVal pom_tab_TWR As DataTable, ByVal pom_folder As String) As String
        Dim pom_TowarID As Integer = -1
        Dim pom_Stawka_VAT As Double = 23
        Dim pom_CenaBrutto As Double = 0
        Dim pom_CenaBruttoP As Double = -1
        Dim pom_CenaNetto As Double = 0
        Dim pom_CenaNettoP As Double = -1
        Dim pom_MAG_ID_IAI As Integer = Rejestr_Odczytaj("Magazyn ID IaI", False).ToString.Trim
        Dim pom_Ilosc As Double = 0
        Dim pom_Rozmiar As String = Rejestr_Odczytaj("Domyślny kod rozmiaru", False).ToString.Trim

        Form_Status_Dodaj_Opis("Rozpoczynam eksport...", False, "", False, False)

        If pom_tab_TWR.Rows.Count > 0 Then
            Dim UTFBezBOM As New System.Text.UTF8Encoding(False)
            Dim w As System.IO.StreamWriter
            ' This uses the same naming rule as the LIGHT file. The writer is opened before the
            ' Try, and Finally closes it.
            w = New System.IO.StreamWriter(pom_folder & "FULL" & IIf(Rejestr_Odczytaj("Czy dodać do nazwy pliku datę i godzinę <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK", "_" & Format(Now, "yyyy-MM-dd_HH.mm.ss"), "") & ".xml", False, UTFBezBOM)
            Dim pom_wartosc As String = ""

            Try
                pom_wartosc = pom_wartosc & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCr
                ' This version is 3.0. Each file is stamped with an expiry 30 days after
                ' generation.
                pom_wartosc = pom_wartosc & "<offer file_format=""IOF"" version=""3.0"" generated_by=""Example Soft Jan Nowak JK_XML2IaI"" generated=""" & Format(Now, "yyyy-MM-dd HH:mm:ss") & """ expires=""" & Format(Now.AddDays(30), "yyyy-MM-dd HH:mm:ss") & """>" & vbCr
                pom_wartosc = pom_wartosc & "<products xmlns:iaiext=""/developers/iof/extensions.phtml"" language=""pol"" currency=""PLN"">" & vbCr
                w.Write(pom_wartosc)
                w.Flush()
                Dim pom_lp As Integer

                For Each _row_TWR As DataRow In pom_tab_TWR.Rows
                    pom_wartosc = ""
                    pom_TowarID = _row_TWR.Item("Twr_TwrID")
                    pom_Stawka_VAT = _row_TWR.Item("Twr_Stawka")
                    Dim pom_Waga As Double = JK_Null(_row_TWR.Item("Twr_WagaKG"), 0)
                    pom_CenaBrutto = _row_TWR.Item("CenaBrutto")
                    pom_CenaNetto = _row_TWR.Item("CenaNetto")
                    pom_CenaBruttoP = _row_TWR.Item("CenaBruttoP")
                    pom_CenaNettoP = _row_TWR.Item("CenaNettoP")
                    pom_Ilosc = _row_TWR.Item("Ilosc")
                    Dim pom_Opis_HTML = _row_TWR.Item("TwrJ_OpisHTML")
                    ' Concatenating with "" turns DBNull into an empty string. & is replaced
                    ' first, so the &quot; added afterwards is not escaped again: A&"B becomes
                    ' A&amp;&quot;B.
                    Dim pom_Opis = (_row_TWR.Item("Twr_Opis") & "").ToString.Replace("&", "&amp;").Replace("""", "&quot;")
                    Dim pom_Name_HTML = _row_TWR.Item("TwrJ_NazwaHTML")
                    Dim pom_EAN = _row_TWR.Item("Twr_Ean")
                    ' The unit id is written as 0 for every product; only the name comes from
                    ' Twr_JM.
                    Dim pom_UnitID As Integer = 0
                    Dim pom_UnitName = _row_TWR.Item("Twr_JM")
                    Dim pom_ProducentNazwa = (_row_TWR.Item("Prd_Nazwa") & "").ToString.Replace("&", "&amp;").Replace("""", "&quot;")
                    Dim pom_ProducentID = _row_TWR.Item("Twr_PrdID")
                    Dim pom_KatNazwa = (_row_TWR.Item("TwGJ_Nazwa") & "").ToString.Replace("&", "&amp;").Replace("""", "&quot;")
                    Dim pom_KatID = _row_TWR.Item("Twes_TwGGIDNumer")
                    Dim pom_DostepnoscID = _row_TWR.Item("Twes_ESklepDostepnosc")

                    Form_Status_Dodaj_Opis("eksportuję towar: " & pom_Name_HTML, False, "", False, False)


                    pom_wartosc = pom_wartosc & "<product id=""" & pom_TowarID & """ vat=""" & XmlConvert.ToString(pom_Stawka_VAT) & """ currency=""PLN"" type=""regular"" producer_code_standard=""AUTO"" code_on_card=""" & pom_EAN & """>" & vbCr

                    pom_wartosc = pom_wartosc & "<producer id=""" & pom_ProducentID & """ name=""" & pom_ProducentNazwa & """/>" & vbCr
                    pom_wartosc = pom_wartosc & "<category id=""" & pom_KatID & """ name=""" & pom_KatNazwa & """/>" & vbCr
                    pom_wartosc = pom_wartosc & "<category_idosell id=""0"" path=""*Kategoria tymczasowa""/>" & vbCr
                    pom_wartosc = pom_wartosc & "<unit id=""" & pom_UnitID & """ name=""" & pom_UnitName & """/>" & vbCr
                    pom_wartosc = pom_wartosc & "<description>" & vbCr
                    ' The HTML name and descriptions go into CDATA sections, so their markup needs
                    ' no entity escaping.
                    pom_wartosc = pom_wartosc & "<name xml:lang=""pol""><![CDATA[" & pom_Name_HTML & "]]></name>" & vbCr
                    pom_wartosc = pom_wartosc & "<long_desc xml:lang=""pol""><![CDATA[" & pom_Opis_HTML & "]]></long_desc>" & vbCr
                    pom_wartosc = pom_wartosc & "<short_desc xml:lang=""pol""><![CDATA[" & pom_Opis & "]]></short_desc>" & vbCr
                    pom_wartosc = pom_wartosc & "</description>" & vbCr
                    pom_wartosc = pom_wartosc & "<price gross=""" & XmlConvert.ToString(pom_CenaBrutto) & """  net=""" & XmlConvert.ToString(pom_CenaNetto) & """/>" & vbCr
                    If pom_CenaBruttoP > -1 Then
                        pom_wartosc = pom_wartosc & "<strikethrough_retail_price gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr
                    End If
                    pom_wartosc = pom_wartosc & "<sizes>" & vbCr
                    ' Availability comes from the item's e-shop record. The default size code
                    ' fills id, name and panel_name alike.
                    pom_wartosc = pom_wartosc & "<size available=""" & pom_DostepnoscID & """ id=""" & pom_Rozmiar & """ name=""" & pom_Rozmiar & """ panel_name=""" & pom_Rozmiar & """ code=""" & pom_TowarID & "_" & pom_Rozmiar & """ code_producer=""" & pom_EAN & """ weight=""" & XmlConvert.ToString(pom_Waga) & """>" & vbCr

                    pom_wartosc = pom_wartosc & "<price gross=""" & XmlConvert.ToString(pom_CenaBrutto) & """ net=""" & XmlConvert.ToString(pom_CenaNetto) & """/>" & vbCr
                    If pom_CenaBruttoP > -1 Then
                        pom_wartosc = pom_wartosc & "<strikethrough_retail_price gross=""" & XmlConvert.ToString(pom_CenaBruttoP) & """ net=""" & XmlConvert.ToString(pom_CenaNettoP) & """/>" & vbCr
                    End If

                    pom_wartosc = pom_wartosc & "<stock id=""" & pom_MAG_ID_IAI & """ quantity=""" & XmlConvert.ToString(pom_Ilosc) & """/>" & vbCr


                    pom_wartosc = pom_wartosc & "</size>" & vbCr
                    pom_wartosc = pom_wartosc & "</sizes>" & vbCr

                    ' A second query runs for each product. It loads the binary attachments linked
                    ' to the item through its attributes.
                    Dim pom_tab_IMG As DataTable = Tabela_Select("DAB_NazwaPliku, DAB_Wartosc", "CDN.DaneBinarne INNER JOIN CDN.TwrAtrybuty ON CDN.DaneBinarne.DAB_DABID = CDN.TwrAtrybuty.TwA_DABID", " TwA_TwrId = " & pom_TowarID, "", False, 0)
                    If pom_tab_IMG.Rows.Count > 0 Then
                        pom_wartosc = pom_wartosc & "<images>" & vbCr
                        pom_wartosc = pom_wartosc & "<large>" & vbCr
                        For Each _row_IMG As DataRow In pom_tab_IMG.Rows
                            ' Each attachment is decoded and re-saved as JPEG under its stored
                            ' file name. The hash is computed after Save, so it matches the file
                            ' on disk. Width and height are read before the image is disposed.
                            Dim pom_Stream As New System.IO.MemoryStream(CType(_row_IMG.Item("DAB_Wartosc"), Byte()))
                            Dim pom_IMG As Image = System.Drawing.Image.FromStream(pom_Stream)
                            pom_IMG.Save(JK_LastChar(_Sciezka_Do_Foto, "\") & _row_IMG.Item("DAB_NazwaPliku"), System.Drawing.Imaging.ImageFormat.Jpeg)
                            pom_Stream.Dispose()
                            pom_wartosc = pom_wartosc & "<image url=""" & JK_LastChar(_Sciezka_Do_Foto, "\") & _row_IMG.Item("DAB_NazwaPliku") & """ changed=""" & Format(Now, "yyyy-MM-dd HH:mm:ss") & """ hash=""" & MD5_File_Sum_Create(JK_LastChar(_Sciezka_Do_Foto, "\") & _row_IMG.Item("DAB_NazwaPliku")) & """ width=""" & pom_IMG.Width & """ height=""" & pom_IMG.Height & """/>" & vbCr
                            pom_IMG.Dispose()
                        Next
                        pom_wartosc = pom_wartosc & "</large>" & vbCr
                        pom_wartosc = pom_wartosc & "</images>" & vbCr
                    End If
                    pom_wartosc = pom_wartosc & "</product>" & vbCr
                    ' pom_lp starts at 0. JK_Redukuj_Pamiec runs after every 21st product, and the
                    ' counter goes back to 0.
                    pom_lp = pom_lp + 1
                    If pom_lp > 20 Then
                        JK_Redukuj_Pamiec()
                        pom_lp = 0
                    End If
                    Application.DoEvents()
                    w.Write(pom_wartosc)
                    w.Flush()
                    pom_wartosc = ""
                Next
                pom_wartosc = pom_wartosc & "</products>" & vbCr
                pom_wartosc = pom_wartosc & "</offer>" & vbCr
                w.Write(pom_wartosc)
                w.Flush()
            Finally
                w.Close()
            End Try
            Form_Status_Dodaj_Opis("Zakończono eksport.", False, "", False, False)
            ' Since pom_wartosc holds only the closing tags at this point, the return value is
            ' that fragment. Eksport ignores it.
            Return pom_wartosc
        Else
            Form_Status_Dodaj_Opis("#SBrak towarów do eksportu!", False, "", False, False)
            Return "Brak towarów do eksportu!"
        End If


    End Function

    ''' <summary>
    ''' Stored as "1" or "0", matching the &lt;&gt; "0" test in Form1_Load.
    ''' </summary>
    Private Sub CheckBox_StockLight_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_StockLight.CheckedChanged
        If _load Then Exit Sub
        Rejestr_Zapisz("Automat_StockLight", IIf(CheckBox_StockLight.Checked, "1", "0"), False)
    End Sub

    Private Sub CheckBox_Full_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox_Full.CheckedChanged
    End Sub

End Class
