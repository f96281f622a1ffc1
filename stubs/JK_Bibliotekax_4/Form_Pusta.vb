' Stand-in for the maker's library JK_Bibliotekax_4, which is not available: the base form of its
' programs, with only the members JK_XML2IaI uses.
Public Class Form_Pusta
    Inherits Form

    Private Const KLUCZ_AUTOSTART As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public SS_Gorny As New MenuStrip With {.Visible = False}
    Public WithEvents TSMI_Opcje As New ToolStripMenuItem("Opcje")
    Public WithEvents TSMI_AutoStart As New ToolStripMenuItem("Autostart") With {.Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel With {.Visible = False}
    Public TS_ProgressBar As New ToolStripProgressBar With {.Visible = False, .Style = ProgressBarStyle.Marquee}
    Public _Form_Opcje As New Form_Opcje With {.Visible = False}

    Public Sub New()
        SS_Gorny.Items.AddRange(New ToolStripItem() {TSMI_Opcje, TSMI_AutoStart})
        SS_Dolny.Items.AddRange(New ToolStripItem() {TSL_Status, TS_ProgressBar})
        Controls.AddRange(New Control() {_Form_Opcje, SS_Gorny, SS_Dolny})
        MainMenuStrip = SS_Gorny
        MyApp_Par_Dodatkowe.AddNew("Połączenie z bazą danych", "Host=localhost;Database=optima;Username=optima;Password=optima", "Connection string bazy danych", Nothing, Nothing)
        MyApp_Par_Dodatkowe.AddNew("Ścieżka do plików LOG", "c:\JK_LOG", "", Nothing, Nothing)
        Using pom_klucz As RegistryKey = Registry.CurrentUser.CreateSubKey(KLUCZ_AUTOSTART)
            TSMI_AutoStart.Checked = pom_klucz.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

    Private Sub TSMI_Opcje_Click(sender As Object, e As EventArgs) Handles TSMI_Opcje.Click
        _Form_Opcje.Pokaz()
    End Sub

    ''' <summary>Puts the program into the user's autostart, or takes it out.</summary>
    Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
        Using pom_klucz As RegistryKey = Registry.CurrentUser.CreateSubKey(KLUCZ_AUTOSTART)
            If TSMI_AutoStart.Checked Then
                pom_klucz.DeleteValue(Application.ProductName, False)
            Else
                pom_klucz.SetValue(Application.ProductName, """" & Application.ExecutablePath & """")
            End If
            TSMI_AutoStart.Checked = pom_klucz.GetValue(Application.ProductName) IsNot Nothing
        End Using
    End Sub

    ''' <summary>Runs the form's Load again, so that it reads the settings saved in the options view.</summary>
    Friend Sub Odczytaj_Ustawienia()
        OnLoad(EventArgs.Empty)
    End Sub

End Class

''' <summary>The options view: the registered additional parameters, each edited and saved to the registry.</summary>
Public Class Form_Opcje
    Inherits UserControl

    Private WithEvents ComboBox_Parametr As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(4, 4), .Width = 320}
    Private Label_Opis As New Label With {.Location = New Point(4, 30), .Size = New Size(320, 26)}
    Private ComboBox_Wartosc As New ComboBox With {.Location = New Point(4, 58), .Width = 320}
    Private WithEvents Button_Zapisz As New Button With {.Text = "Zapisz", .Location = New Point(4, 84)}
    Private WithEvents Button_Zamknij As New Button With {.Text = "Zamknij", .Location = New Point(84, 84)}

    Public Sub New()
        Size = New Size(330, 112)
        BorderStyle = BorderStyle.FixedSingle
        Controls.AddRange(New Control() {ComboBox_Parametr, Label_Opis, ComboBox_Wartosc, Button_Zapisz, Button_Zamknij})
    End Sub

    Public Sub Pokaz()
        ComboBox_Parametr.Items.Clear()
        For Each pom_parametr As Parametry_Dodatkowe.Parametr In MyApp_Par_Dodatkowe.Lista
            ComboBox_Parametr.Items.Add(pom_parametr.Nazwa)
        Next
        ComboBox_Parametr.SelectedIndex = 0
        Visible = True
        BringToFront()
    End Sub

    Private Sub ComboBox_Parametr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Parametr.SelectedIndexChanged
        Dim pom_parametr As Parametry_Dodatkowe.Parametr = MyApp_Par_Dodatkowe.Lista(ComboBox_Parametr.SelectedIndex)
        Label_Opis.Text = pom_parametr.Opis
        ComboBox_Wartosc.Items.Clear()
        If pom_parametr.Wartosci IsNot Nothing Then ComboBox_Wartosc.Items.AddRange(pom_parametr.Wartosci)
        ComboBox_Wartosc.Text = Rejestr_Odczytaj(pom_parametr.Nazwa, False)
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Rejestr_Zapisz(ComboBox_Parametr.Text, ComboBox_Wartosc.Text, False)
        CType(ParentForm, Form_Pusta).Odczytaj_Ustawienia()
    End Sub

    Private Sub Button_Zamknij_Click(sender As Object, e As EventArgs) Handles Button_Zamknij.Click
        Visible = False
    End Sub

End Class
