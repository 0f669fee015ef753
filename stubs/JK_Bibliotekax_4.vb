' Stand-in for the shared library JK_Bibliotekax_4, which is not to be had: the members that the
' program calls, written from its callers. Parameters that every caller passes with the same
' value are taken and ignored (named nieuzywany).
Namespace JK_Bibliotekax_4

    Public Module JK_Struktury
        Public Class MyApp_Par_Dodatkowe_Class
            Public ReadOnly Lista As New List(Of Par_Dodatkowy)

            Public Class Par_Dodatkowy
                Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                    Kombo
                End Enum
                Public Nazwa, Wartosc_Domyslna As String
                Public Wartosci() As String
            End Class

            ' A parameter registered again replaces the one of that name.
            Public Sub AddNew(nazwa As String, wartosc_domyslna As String, nieuzywany As String, nieuzywany2 As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow, wartosci() As String)
                Lista.RemoveAll(Function(pomPar) pomPar.Nazwa = nazwa)
                Lista.Add(New Par_Dodatkowy With {.Nazwa = nazwa, .Wartosc_Domyslna = wartosc_domyslna, .Wartosci = wartosci})
            End Sub
        End Class
    End Module

    Public Module JK_Module1
        Public MyApp_Par_Dodatkowe As New MyApp_Par_Dodatkowe_Class
        Public _Form_Status As JK_Form_Status

        ' Encodes what the program stores.
        Public Function JK_Kr(tekst As String, nieuzywany As Boolean, klucz As String) As String
            Dim pomKlucz = Text.Encoding.UTF8.GetBytes(klucz & "JK")
            Dim pomBajty = Text.Encoding.UTF8.GetBytes(tekst)
            For i = 0 To pomBajty.Length - 1
                pomBajty(i) = pomBajty(i) Xor pomKlucz(i Mod pomKlucz.Length)
            Next
            Return Convert.ToBase64String(pomBajty)
        End Function

        ' Adds a line to the status window and shows it. A leading "#C", "#P" or "#S" is a
        ' format code: the line is shown without it, a "#C" line in red.
        Public Sub Form_Status_Dodaj_Opis(opis As String, nieuzywany As Boolean, nieuzywany2 As String, nieuzywany3 As Boolean, nieuzywany4 As Boolean)
            If _Form_Status Is Nothing OrElse _Form_Status.IsDisposed Then _Form_Status = New JK_Form_Status
            Dim pomKod = Left(opis, 2)
            If {"#C", "#P", "#S"}.Contains(pomKod) Then opis = Mid(opis, 3)
            With _Form_Status.Lista.Items.Add(opis)
                If pomKod = "#C" Then .ForeColor = Color.Red
                .EnsureVisible()
            End With
            If Not _Form_Status.Visible Then _Form_Status.Show()
        End Sub

        Public Sub JK_Progres_Pokaz_Center_Form(form As Form, progres As JK_Progress)
            progres.Location = New Point(form.Left + (form.Width - progres.Width) \ 2, form.Top + (form.Height - progres.Height) \ 2)
            progres.Show()
            progres.Refresh()
        End Sub

        Public Sub JK_Progres_Ukryj(progres As JK_Progress)
            progres.Hide()
        End Sub

        ' A modal message with its title, text and icon; gives back the button pressed.
        Public Function JK_Komunikat(nieuzywany As _Tlo, nieuzywany2 As _Ikona, tytul As String, tekst As String, nieuzywany3 As String, nieuzywany4 As _Button_Ikona, nieuzywany5 As String, nieuzywany6 As _Button_Ikona, nieuzywany7 As Boolean, nieuzywany8 As Integer, nieuzywany9 As DialogResult, nieuzywany10 As Integer, nieuzywany11 As String, nieuzywany12 As _Button_Ikona, nieuzywany13 As Object) As DialogResult
            Using pomForm As New Form With {.Text = tytul, .BackColor = Color.MistyRose, .Size = New Size(420, 170), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False}
                Dim pomOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                pomForm.Controls.Add(New Label With {.Text = tekst, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft})
                pomForm.Controls.Add(New PictureBox With {.Image = SystemIcons.Error.ToBitmap, .Dock = DockStyle.Left, .Width = 60, .SizeMode = PictureBoxSizeMode.CenterImage})
                pomForm.Controls.Add(pomOK)
                pomForm.AcceptButton = pomOK
                Return pomForm.ShowDialog()
            End Using
        End Function

        ' Called where nothing is left to do.
        Public Sub oo()
        End Sub
    End Module

    Public Enum _Tlo
        TloCzerwone
    End Enum

    Public Enum _Ikona
        Blad
    End Enum

    Public Enum _Button_Ikona
        OK
        Brak
    End Enum

    ' The user's registry, one key for the program.
    Public Module JK_Rejestry
        Private Function Klucz() As Microsoft.Win32.RegistryKey
            Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & Application.ProductName)
        End Function

        Public Sub Rejestr_Zapisz(nazwa As String, wartosc As String, nieuzywany As Boolean)
            Using pomKlucz = Klucz()
                pomKlucz.SetValue(nazwa, wartosc)
            End Using
        End Sub

        ' The stored value; when none is stored, the registered parameter's default, else "".
        Public Function Rejestr_Odczytaj(nazwa As String, nieuzywany As Boolean) As String
            Dim pomPar = MyApp_Par_Dodatkowe.Lista.Find(Function(pomParametr) pomParametr.Nazwa = nazwa)
            Using pomKlucz = Klucz()
                Return pomKlucz.GetValue(nazwa, If(pomPar?.Wartosc_Domyslna, ""))
            End Using
        End Function
    End Module

    ' Stand-in for the licence check: it always refuses. Nothing unlocks it.
    Public Module Module_JK_Licencja
        Public ReadOnly _Czy_Wersja_Demo As Boolean = True
        Public ReadOnly _Licencja_Wersja As String = "wersja DEMO"
        Public ReadOnly _Licencja_WersjaNr As Integer = 0
    End Module

    Public Module Module_JK_Tabele
        Public _Wspolpraca_Z_Optima, _Sprawdzac_Wersje As Boolean
        ' The SQL Server connection of a company switch, which licence level above 1 alone allows.
        Public _Serwer, _Serwer_User, _Serwer_Haslo As String
        Public _Serwer_Integrated_Security As Boolean
        Public Connection_Baza As SqlClient.SqlConnection
        Public Tabela_WykonajPolecenie_Baza_Command As SqlClient.SqlCommand

        ' Opens the company data in the accounting program's stand-in; form.Tag tells whether it could.
        Public Sub Ustal_Connection(form As Form, nieuzywany As Boolean, nieuzywany2 As String, nieuzywany3 As Boolean)
            Try
                CDNBase.Dane.Otworz()
                form.Tag = True
            Catch ex As Exception
                JK_Komunikat(_Tlo.TloCzerwone, _Ikona.Blad, "Błąd", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                form.Tag = False
            End Try
        End Sub

        ' Refreshes the tables kept for a company after a switch: this stand-in keeps none.
        Public Sub Tabeal_STAT()
        End Sub
    End Module

    Public Module JK_Wielofirmowosc_Module
        Public JK_OPT_Login As CDNBase.Login
        Public JK_OPT_Sesja As CDNBase.AdoSession
        Private _Form As Object

        ' Fills the form's company combo with "Name;Database" and selects the company opened, the first.
        Public Sub JK_OPT_Wielofirmowosc(form As Object, nieuzywany As Boolean)
            _Form = form
            For Each pomFirma In CDNBase.Dane.Dokument.Root.Elements("Firma")
                form.ComboBox_Bazy_Wielofirmowosc.Items.Add(pomFirma.@Nazwa & ";" & pomFirma.@Baza)
            Next
            form.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
        End Sub

        ' Logs into the company chosen in the form's company combo.
        Public Function JK_CDN_LogowanieAutomatyczne(nieuzywany As String, nieuzywany2 As Object) As Boolean
            Try
                JK_OPT_Login = New CDNBase.Login(_Form.ComboBox_Bazy_Wielofirmowosc.Text.Split(";")(1))
                Return True
            Catch ex As Exception
                JK_Komunikat(_Tlo.TloCzerwone, _Ikona.Blad, "Błąd logowania", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                Return False
            End Try
        End Function

        Public Sub Wylogowanie()
            JK_OPT_Login = Nothing
        End Sub
    End Module

    Public Module JK_Funkcje_Graficzne
        ' A button shows its flat border while the mouse is over it.
        Public Sub JK_Dodaj_Handler_MouseEnter_Leave(form As Form)
            For Each pomButton In form.Controls.OfType(Of Button)()
                Dim pomStyl = pomButton.FlatStyle
                AddHandler pomButton.MouseEnter, Sub() pomButton.FlatStyle = FlatStyle.Flat
                AddHandler pomButton.MouseLeave, Sub() pomButton.FlatStyle = pomStyl
            Next
        End Sub
    End Module

    ' The program's base form: a status strip at the top, one at the bottom with TSL_Status, and
    ' the options button.
    Public Class Form_Pusta
        Inherits Form
        Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top}
        Public SS_Dolny As New StatusStrip
        Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}
        Public _Form_Opcje As New Form_Opcje

        Public Sub New()
            SS_Dolny.Items.Add(TSL_Status)
            Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
        End Sub
    End Class

    ' The options button: it shows every registered parameter with its value, and saves them.
    Public Class Form_Opcje
        Inherits Button

        Public Sub New()
            Text = "Opcje"
            Size = New Size(60, 20)
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            Using pomForm As New Form With {.Text = "Opcje", .AutoSize = True, .StartPosition = FormStartPosition.CenterParent}
                Dim pomPanel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
                For Each pomPar In MyApp_Par_Dodatkowe.Lista
                    pomPanel.Controls.Add(New Label With {.Text = pomPar.Nazwa, .AutoSize = True})
                    Dim pomKombo As New ComboBox With {.Tag = pomPar.Nazwa, .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
                    pomKombo.Items.AddRange(pomPar.Wartosci)
                    pomKombo.SelectedItem = Rejestr_Odczytaj(pomPar.Nazwa, False)
                    pomPanel.Controls.Add(pomKombo)
                Next
                pomPanel.Controls.Add(New Button With {.Text = "Zapisz", .DialogResult = DialogResult.OK})
                pomForm.Controls.Add(pomPanel)
                If pomForm.ShowDialog(FindForm) = DialogResult.OK Then
                    For Each pomKombo In pomPanel.Controls.OfType(Of ComboBox)()
                        Rejestr_Zapisz(pomKombo.Tag, pomKombo.Text, False)
                    Next
                End If
            End Using
        End Sub
    End Class

    ' The status window that logs the import.
    Public Class JK_Form_Status
        Inherits Form
        Public ReadOnly Lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None}

        Public Sub New()
            Text = "Status"
            Size = New Size(600, 300)
            Lista.Columns.Add("", 570)
            Controls.Add(Lista)
        End Sub
    End Class

    ' The wait window shown over a form while it works.
    Public Class JK_Progress
        Inherits Form

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            ShowInTaskbar = False
            Size = New Size(220, 50)
            Controls.Add(New Label With {.Text = "Proszę czekać...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
            Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Bottom})
        End Sub
    End Class

End Namespace
