' Imports VAT register entries into the accounting system from a CSV export: the user loads a
' file, then saves its rows as VAT records. Wczytaj_CSV reads the file through the ACE text driver
' into _DataTable and sorts it by the document-number column, which Dodaj_Vat relies on. Dodaj_Vat
' treats consecutive rows with the same document number as one VAT record with one element per
' row. It saves each record in its own session once the next document starts or the loop ends.
' Contractors are looked up per document; when the lookup throws, Dodaj_KNT creates one or falls
' back to the placeholder contractor !NIEOKREŚLONY!.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Struktury
Imports System.IO

Public Class Form1
    Public GenerujDokumenty_BLAD As Boolean = False


    Public Form_Status As JK_Bibliotekax_4.JK_Form_Status = Nothing
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Holds the loaded CSV rows; it is replaced on every load and again by the sorted copy, and
    ''' Dodaj_Vat reads it in that sorted order.
    ''' </summary>
    Public _DataTable As New DataTable
    Private Podmioty As Object
    Public demo As Boolean = True
    ''' <summary>
    ''' Stays True until Form1_Load has finished setting up the form.
    ''' </summary>
    Public _load As Boolean = True
    ''' <summary>
    ''' Session used only for contractor work; each call to Dodaj_KNT or Uzyj_KNT_Nieokreslony
    ''' replaces it with a new one.
    ''' </summary>
    Private sesja_KNT As CDNBase.AdoSession
    ''' <summary>
    ''' Registers the extra Tak/Nie parameter that Dodaj_KNT later reads from the registry, then
    ''' sets the library flags before the connection is set up.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        JK_Module1.MyApp_Par_Dodatkowe.AddNew("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", "Nie", "", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Kombo, {"Tak", "Nie"})

        JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)

        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)
        ' When Tag is False after Ustal_Connection, End stops the whole process before the form is
        ' shown.
        If Me.Tag = False Then End

    End Sub

    ''' <summary>
    ''' Sets up the form once the constructor has connected; the default register "Sprzedaż" chosen
    ''' here decides the record type and purchase-kind handling in Dodaj_Vat.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        TSL_Status.TextAlign = ContentAlignment.MiddleLeft

        ' The demo flag only changes the message in Dodaj_Vat; the 5-row limit itself comes from
        ' the TOP 5 query in Wczytaj_CSV.
        demo = Module_JK_Licencja._Czy_Wersja_Demo
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", (JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, "")), False)
        Me.Text = "Import VAT z FAVATO.PL CSV [" & JK_Bibliotekax_4.Module_JK_Licencja._Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"

        JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, False)
        ComboBox_Rejestr.Text = "Sprzedaż"
        My.Application.DoEvents()
        _load = False

        TSL_Status.Visible = True
        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Returns a contractor for a row whose lookup failed, by creating a new one or reusing
    ''' !NIEOKREŚLONY!. Any error during creation also falls back to !NIEOKREŚLONY!, so the caller
    ''' always gets an object unless that fallback throws.
    ''' </summary>
    Public Function Dodaj_KNT(pom_tab_TraNag_row As System.Data.DataRow) As CDNHeal.Kontrahent
        Dim rKontrahent_KNT As CDNHeal.Kontrahent = Nothing
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" Then
            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)

            rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
        Else
            ' Column 10 holds the tax number; spaces and dashes are stripped, so "123-456-78-90"
            ' becomes "1234567890".
            Dim pomNip As String = (pom_tab_TraNag_row(10) & "").Replace(" ", "").Replace("-", "").Trim
            sesja_KNT = JK_OPT_Login.CreateSession
            Try
                Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")


                rKontrahent_KNT = Podmioty.addNew
                ' When SprawdzNIP returns 0 the number is cleared, and the else branch is taken.
                If rKontrahent_KNT.NumerNIP.SprawdzNIP("", pomNip) = 0 Then
                    pomNip = ""
                End If
                If pomNip <> "" Then
                    rKontrahent_KNT.Akronim = pomNip
                    rKontrahent_KNT.NipE = pomNip
                    rKontrahent_KNT.Finalny = 0
                Else
                    ' With no valid number, the acronym still gets the cleaned raw text of column
                    ' 10, and the contractor is flagged Finalny = 1 instead of 0.
                    rKontrahent_KNT.Akronim = (pom_tab_TraNag_row(10) & "").Replace(" ", "").Replace("-", "").Trim
                    rKontrahent_KNT.Finalny = 1
                End If

                ' The name is split into 50-character parts; a 120-character name fills Nazwa1
                ' with 1–50, Nazwa2 with 51–100 and Nazwa3 with 101–120.
                rKontrahent_KNT.Nazwa1 = Mid(pom_tab_TraNag_row(3) & "", 1, 50)
                rKontrahent_KNT.Nazwa2 = Mid(pom_tab_TraNag_row(3) & "", 51, 50)
                rKontrahent_KNT.Nazwa3 = Mid(pom_tab_TraNag_row(3) & "", 101, 50)
                rKontrahent_KNT.Adres.Ulica = pom_tab_TraNag_row(4) & ""
                rKontrahent_KNT.Adres.KodPocztowyZKreska = pom_tab_TraNag_row(7) & ""
                rKontrahent_KNT.Adres.Miasto = pom_tab_TraNag_row(6) & ""

                sesja_KNT.Save()


                Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(3) & ""), False, "", False, False)
                ' After saving, the contractor is fetched again by its code, with single quotes
                ' doubled for the filter, and that fetched object is what the method returns.
                rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & rKontrahent_KNT.Akronim.Replace("'", "''") & "'")

            Catch ex As Exception
                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(3) & "") & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
                rKontrahent_KNT = Uzyj_KNT_Nieokreslony(rKontrahent_KNT, pom_tab_TraNag_row)
            End Try
        End If
        Return rKontrahent_KNT
    End Function

    ''' <summary>
    ''' Fetches the contractor with code !NIEOKREŚLONY! in a new session and copies the row's tax
    ''' number, name and address onto it. The incoming parameter is overwritten, and no Save is
    ''' called here.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(rKontrahent_KNT As CDNHeal.Kontrahent, pom_tab_TraNag_row As System.Data.DataRow) As CDNHeal.Kontrahent
        sesja_KNT = JK_OPT_Login.CreateSession
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")
        rKontrahent_KNT.NipE = pom_tab_TraNag_row(10).ToString.Replace(" ", "").Replace("-", "").Trim
        rKontrahent_KNT.Nazwa1 = Mid(pom_tab_TraNag_row(3) & "", 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid(pom_tab_TraNag_row(3) & "", 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid(pom_tab_TraNag_row(3) & "", 101, 50)
        rKontrahent_KNT.Adres.Ulica = pom_tab_TraNag_row(4) & ""
        rKontrahent_KNT.Adres.KodPocztowyZKreska = pom_tab_TraNag_row(7) & ""
        rKontrahent_KNT.Adres.Miasto = pom_tab_TraNag_row(6) & ""

        Uzyj_KNT_Nieokreslony = rKontrahent_KNT

    End Function

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_CSV()
    End Sub

    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click
        Importuj_CSV()
    End Sub
    ''' <summary>
    ''' Dodaj_Vat runs only when the automatic login for "KB;KP" succeeds. Saving is then disabled
    ''' so the same table cannot be imported twice, and the progress display is hidden either way.
    ''' </summary>
    Private Sub Importuj_CSV()
        If JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing) = True Then
            Dodaj_Vat()
            Button_Zapisz.Enabled = False
        End If
        JK_Progres_Ukryj(JK_Progres)
    End Sub

    ''' <summary>
    ''' Switches the database for multi-company work, but only when the licence version number is
    ''' above 1. The combo text is split on ";" and the second part becomes the catalog, so
    ''' "Firma;CDN_Firma" connects to CDN_Firma.
    ''' </summary>
    Private Sub ComboBox_Bazy_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged
        If Module_JK_Licencja._Licencja_WersjaNr > 1 Then
            Dim pomSTR() As String = Me.ComboBox_Bazy_Wielofirmowosc.Text.Split(";")
            Dim pomStrConn As String

            pomStrConn = "Data Source=" & Module_JK_Tabele._Serwer &
                ";Initial Catalog=" & pomSTR(1) & ";" &
                IIf(Module_JK_Tabele._Serwer_Integrated_Security = True, "Integrated Security=True",
                    "user id=" & Module_JK_Tabele._Serwer_User &
                    ";password=" & Module_JK_Tabele._Serwer_Haslo)
            ' Closing the old connection may throw when it was never opened; that error is ignored
            ' so the new connection can still be built.
            Try : Module_JK_Tabele.Connection_Baza.Close() : Catch ex As Exception : End Try
            Module_JK_Tabele.Connection_Baza = New SqlClient.SqlConnection(pomStrConn)
            Module_JK_Tabele.Connection_Baza.Open()
            ' The shared command is rebuilt on the new connection, with a 15-second timeout.
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New SqlClient.SqlCommand
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection = Module_JK_Tabele.Connection_Baza
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Module_JK_Tabele.Tabeal_STAT()
        End If
    End Sub
    ''' <summary>
    ''' Loads the chosen CSV into _DataTable; saving is re-enabled only when the load and sort
    ''' succeed.
    ''' </summary>
    Private Sub Wczytaj_CSV()
        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        ' The file name is preset to "*.csv", so an unchanged name means the dialog was cancelled
        ' and nothing is loaded.
        OpenFileDialog1.FileName = "*.csv"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()
        If OpenFileDialog1.FileName <> "*.csv" Then
            Dim pomStrConn, pomSQL As String
            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Try

                ' The ACE text driver reads schema.ini from the CSV's folder. This file forces all
                ' 24 columns to Text, so IMEX type guessing cannot mangle tax numbers or amounts.
                ' It also names the columns F0 to F23 (schema.ini counts them from Col1), which the
                ' sort below relies on.
                ' FileMode.Create overwrites any schema.ini already in that folder.
                Using fileStream As New FileStream(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini", FileMode.Create, FileAccess.Write)
                    Using wms As New StreamWriter(fileStream)
                        wms.WriteLine("[" & OpenFileDialog1.SafeFileName & "]")
                        wms.WriteLine("Format=CSVDelimited")
                        wms.WriteLine("DecimalSymbol=.")
                        wms.WriteLine("DateTimeFormat=yyyy-MMM-dd")
                        For c = 0 To 23
                            wms.WriteLine("Col" & (c + 1) & "=F" & c & " Text Width 200")
                        Next
                        wms.Close()
                        wms.Dispose()
                    End Using
                    fileStream.Close()
                    fileStream.Dispose()
                End Using


                ' The folder, not the file, is the data source; HDR=Yes takes the first line as
                ' headers, and CharacterSet=65001 reads the file as UTF-8.
                pomStrConn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""Text;HDR=Yes;IMEX=1;CharacterSet=65001"""

                ' In the demo version only the first 5 rows are read.
                pomSQL = "SELECT " & IIf(Module_JK_Licencja._Czy_Wersja_Demo = True, " TOP  5 ", "") & " * FROM [" & OpenFileDialog1.SafeFileName & "]"
                Using pomOleDbConnection1 As New OleDb.OleDbConnection(pomStrConn)
                    pomOleDbConnection1.Open()
                    Dim pomOleDbCommand1 As New OleDb.OleDbCommand(pomSQL, pomOleDbConnection1)
                    Dim pomOleDbDataAdapter As New OleDb.OleDbDataAdapter(pomOleDbCommand1)
                    pomOleDbDataAdapter.Fill(_DataTable)
                    pomOleDbDataAdapter.Dispose()
                    pomOleDbCommand1.Dispose()
                    pomOleDbConnection1.Close()
                    pomOleDbConnection1.Dispose()
                End Using
                ' Removes the generated schema.ini once the data is in memory; a failure to delete
                ' does not stop the load.
                Try : File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini") : Catch ex As Exception : oo() : End Try
                ' Sorting by F2, the document number, puts all rows of one document next to each
                ' other, which Dodaj_Vat needs to group them into one record. An empty result
                ' makes CopyToDataTable throw, which lands in the catch below.
                _DataTable = _DataTable.Select("1=1", "F2 ASC").CopyToDataTable
                Button_Zapisz.Enabled = True
            Catch ex As Exception
                JK_Progres_Ukryj(JK_Progres)

                JK_Komunikat(_Tlo.TloCzerwone, _Ikona.Blad, "Błąd", ex.Message, "", _Button_Ikona.OK, "", _Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
            End Try

            JK_Progres_Ukryj(JK_Progres)
        End If

    End Sub

    ''' <summary>
    ''' Walks the sorted rows and builds one VAT record per run of equal document numbers. For rows
    ''' A, A, B, record A gets two elements and is saved when the first B row arrives, and B is
    ''' saved after the loop. An error on one row is logged and the loop goes on with the next row.
    ''' </summary>
    Public Sub Dodaj_Vat()
        Dim JK_OPT_Zapis_Vat As CDNRVAT.VATClass = Nothing

        If _DataTable.Rows.Count > 0 Then
            dodajopis("Liczba dokumentów do przeniesienia: " & _DataTable.Rows.Count & IIf(demo = True, " - wersja DEMO przenosi max 5 dokumentów.", ""))
            Dim pomLp As Integer = -1
            Dim pomNrDokumentu As String = ""
            For Each pom_tab_TraNag_row As DataRow In _DataTable.Rows
                pomLp += 1

                ' Rows with an empty contractor name (column 3) are skipped entirely and add no
                ' element.
                If IsDBNull(pom_tab_TraNag_row(3)) = False Then
                    dodajopis("Generuję zapisy vat dla kontrahenta: " & pom_tab_TraNag_row(3))
                    TSL_Status.Text = "Generuję zapisy vat dla kontrahenta: " & vbNewLine & pom_tab_TraNag_row(3)
                    My.Application.DoEvents()

                    Try

                        ' A new document number closes the previous record and opens a new one;
                        ' the first row has no previous record to close.
                        If pomNrDokumentu.Trim <> (pom_tab_TraNag_row(2) & "").Trim Then
                            If pomNrDokumentu.Trim <> "" Then
                                ' An empty result means no duplicate was found and the record is
                                ' saved; otherwise the record is only logged, and it is dropped
                                ' when the session is replaced below.
                                Dim pomBlad As String = JK_OPT_Zapis_Vat.SprawdzDuplikatVATEx(0)
                                If pomBlad = "" Then
                                    JK_OPT_Sesja.Save()
                                Else
                                    dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pomBlad)
                                End If

                            End If
                            JK_OPT_Sesja = JK_OPT_Login.CreateSession
                            JK_OPT_Zapis_Vat = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew
                            Dim Payer_CDN_Podmoty As CDNHeal.Kontrahent
                            Try
                                ' RadioButton1 chooses lookup by contractor code, matched against
                                ' column 2; otherwise the lookup uses the cleaned tax number from
                                ' column 10. A failed lookup throws, and the catch creates the
                                ' contractor.
                                If RadioButton1.Checked = True Then
                                    Payer_CDN_Podmoty = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & (pom_tab_TraNag_row(2) & "").Replace("'", "''") & "'")
                                Else
                                    Payer_CDN_Podmoty = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & pom_tab_TraNag_row(10).ToString.Replace(" ", "").Replace("-", "").Trim.Replace("'", "''") & "'")
                                End If
                            Catch ex As Exception
                                Payer_CDN_Podmoty = Dodaj_KNT(pom_tab_TraNag_row)
                            End Try

                            JK_OPT_Zapis_Vat.Podmiot = Payer_CDN_Podmoty


                            JK_OPT_Zapis_Vat.Dokument = (pom_tab_TraNag_row(2) & "").Trim
                            pomNrDokumentu = JK_OPT_Zapis_Vat.Dokument.Trim
                            ' Record type 2 is used for the "Sprzedaż" register and 1 for any
                            ' other register.
                            JK_OPT_Zapis_Vat.Typ = IIf(ComboBox_Rejestr.Text = "Sprzedaż", 2, 1)
                            JK_OPT_Zapis_Vat.Rejestr = ComboBox_Rejestr.Text.ToUpper
                            Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & JK_OPT_Zapis_Vat.Rejestr, False, "", False, False)

                            ' Column 1 supplies the entry, operation and issue dates alike.
                            JK_OPT_Zapis_Vat.DataZap = pom_tab_TraNag_row(1)
                            JK_OPT_Zapis_Vat.DataOpe = pom_tab_TraNag_row(1)
                            JK_OPT_Zapis_Vat.DataWys = pom_tab_TraNag_row(1)
                            JK_OPT_Zapis_Vat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                            ' Only the first row of a document decides this; a net of "-100.00"
                            ' becomes "-100,00", which is below 0, so the record is marked as a
                            ' correction.
                            JK_OPT_Zapis_Vat.Korekta = IIf(pom_tab_TraNag_row(13).ToString.Replace(".", ",") < 0, 1, 0)
                        End If


                        Dim pomVATElement1 As CDNRVAT.VATElement = JK_OPT_Zapis_Vat.Elementy.AddNew

                        ' Column 12 gives the rate: "ZW" gives flag 1, "NIE PODLEGA" gives flag 4,
                        ' and anything else gives flag 2 with the percent sign removed, so "23%"
                        ' becomes rate 23.
                        Select Case pom_tab_TraNag_row(12).ToString.ToUpper
                            Case "ZW"
                                pomVATElement1.Flaga = 1
                                pomVATElement1.Stawka = 0
                            Case "NIE PODLEGA"
                                pomVATElement1.Flaga = 4
                                pomVATElement1.Stawka = 0
                            Case Else
                                pomVATElement1.Flaga = 2
                                pomVATElement1.Stawka = pom_tab_TraNag_row(12).ToString.ToUpper.Replace("%", "")
                        End Select
                        If ComboBox_Rejestr.Text = "Sprzedaż" Then
                            pomVATElement1.Odliczenia = 1
                        Else
                            pomVATElement1.Odliczenia = 1
                            ' Column 11 maps to a purchase kind from 1 to 7; text that matches no
                            ' case leaves RodzajZakupu at its default.
                            Select Case pom_tab_TraNag_row(11).ToString.ToUpper
                                Case "TOWARY", "zakup towarów handlowych i materiałów".ToUpper : pomVATElement1.RodzajZakupu = 1
                                Case "INNE", "pozostałe wydatki".ToUpper, "koszty uboczne zakupu".ToUpper : pomVATElement1.RodzajZakupu = 2
                                Case "ŚRODKI TRWAŁE" : pomVATElement1.RodzajZakupu = 3
                                Case "USŁUGI" : pomVATElement1.RodzajZakupu = 4
                                Case "ŚRODKI TRANSPORTU" : pomVATElement1.RodzajZakupu = 5
                                Case "NIERUCHOMOŚCI" : pomVATElement1.RodzajZakupu = 6
                                Case "PALIWO" : pomVATElement1.RodzajZakupu = 7
                            End Select
                        End If


                        ' The amounts are converted with a comma as decimal separator, so "100.50"
                        ' is written as "100,50".
                        pomVATElement1.Netto = pom_tab_TraNag_row(13).ToString.Replace(".", ",")
                        pomVATElement1.VAT = pom_tab_TraNag_row(14).ToString.Replace(".", ",")
                        oo()
                    Catch ex As Exception
                        If IsNothing(ex.InnerException) = False Then
                            dodajopis("#CBłąd generowania zapisu VAT! " & vbNewLine &
                                      ex.Message & vbNewLine & ex.InnerException.Message)
                        Else
                            dodajopis("#CBłąd generowania zapisu VAT! " & vbNewLine &
                                      ex.Message)
                        End If
                    End Try
                End If
            Next
            ' The last document has no following row to trigger its save, so it is checked and
            ' saved here.
            If pomNrDokumentu.Trim <> "" Then
                Dim pomBlad As String = JK_OPT_Zapis_Vat.SprawdzDuplikatVATEx(0)
                If pomBlad = "" Then
                    JK_OPT_Sesja.Save()
                Else
                    dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pomBlad)
                End If
            End If

            Wylogowanie()

            My.Application.DoEvents()
        End If

        TSL_Status.Visible = True

        TSL_Status.Text = ""
    End Sub

    ''' <summary>
    ''' Sends the message with its prefix to the status log; a leading #C or #P is then removed for
    ''' the status bar, so "#CBłąd" shows as "Błąd". Other prefixes such as #S are not removed.
    ''' </summary>
    Public Sub dodajopis(opis As String)
        Form_Status_Dodaj_Opis(opis, False, "", False, False)
        If Mid(opis, 1, 2) = "#C" Or Mid(opis, 1, 2) = "#P" Then opis = Mid(opis, 3)
        TSL_Status.Text = opis
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        Button_Zapisz.Enabled = False
    End Sub

End Class
