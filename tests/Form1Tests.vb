<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts the main window as the program does, with the accounting program's stand-in on
' a new data file, and does what a user does; what the stand-in stored is read back from the file.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The fifteen FAVATO columns in the order that Wiersz writes them. Importuj and the loading
    ''' tests put this line first, as the file's header row.
    ''' </summary>
    Private Const Naglowek = "Lp,Data,Numer,Kontrahent,Ulica,Nr,Miasto,Kod,Kraj,Email,NIP,Rodzaj,Stawka,Netto,VAT"
    ''' <summary>
    ''' Each test gets a new random temp folder. It holds the data file and the loaded CSV, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName)).FullName
    Private ReadOnly Baza As String = Path.Combine(Folder, "baza.xml")
    ''' <summary>
    ''' Actions for the modal windows the tests open, taken in the order those windows appear.
    ''' </summary>
    Private ReadOnly Akcje As New Queue(Of Action(Of Form))
    Private ReadOnly Komunikaty As New List(Of String)
    ''' <summary>
    ''' Tick is raised on the UI thread, so it also runs inside the message loop of a modal dialog
    ''' that a PerformClick opened. That lets the test act on the dialog before the click returns.
    ''' </summary>
    Private WithEvents Straznik As Timer
    ''' <summary>
    ''' The modal window last handled. A window that stays open or visible for a few ticks is not
    ''' given a second action.
    ''' </summary>
    Private Obsluzony As Form
    Private Okno As Form1

    Private Sub Start()
        ' Set before Form1 is made, because opening the data reads this variable. Without a file,
        ' a company "Firma" / CDN_Firma is created; Zmiana_firmy writes its own file first.
        Environment.SetEnvironmentVariable("CDN_BAZA_XML", Baza)
        Straznik = New Timer With {.Interval = 50, .Enabled = True}
        Okno = New Form1
        Okno.Show()
    End Sub

    ' A modal window gets the user's next action; one that no action waits for is a message,
    ' noted and closed.
    Private Sub Straznik_Tick(sender As Object, e As EventArgs) Handles Straznik.Tick
        ' Only a visible modal window is handled. The main form and the status window are shown
        ' modelessly.
        Dim pomOkno = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f IsNot Obsluzony)
        If pomOkno Is Nothing Then Return
        Obsluzony = pomOkno
        If Akcje.Count > 0 Then
            Akcje.Dequeue()(pomOkno)
        Else
            ' Messages from JK_Komunikat hold their text in a direct Label. A modal window with no
            ' label and no queued action makes First throw.
            Komunikaty.Add(pomOkno.Controls.OfType(Of Label).First.Text)
            pomOkno.Close()
        End If
    End Sub

    Private Shared Function Kontrolki(rodzic As Control) As IEnumerable(Of Control)
        ' Every control under rodic, each one followed by its own descendants.
        Return rodzic.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Kontrolki(k)))
    End Function

    Private Shared Sub Kliknij(okno As Form, tekst As String)
        ' The first button with exactly this text. It throws when there is none.
        Kontrolki(okno).OfType(Of Button).First(Function(b) b.Text = tekst).PerformClick()
    End Sub

    ' Chooses the file in the open dialog, or closes the dialog for Nothing.
    Private Sub Wczytaj(tresc As String)
        Dim pomPlik = Path.Combine(Folder, "favato.csv")
        Akcje.Enqueue(Sub(pomOkno)
                          If tresc Is Nothing Then
                              pomOkno.Close()
                              Return
                          End If
                          File.WriteAllText(pomPlik, tresc)
                          ' The path goes into the dialog's combo that shows the filter "*.csv",
                          ' and its Open button confirms it.
                          pomOkno.Controls.OfType(Of ComboBox).First(Function(k) k.Text = "*.csv").Text = pomPlik
                          Kliknij(pomOkno, "Open")
                      End Sub)
        Obsluzony = Nothing ' the open dialog's window comes back each time
        ' The dialog, and any message after it, is handled by Straznik_Tick before this call
        ' returns.
        Okno.Button_Wczytaj.PerformClick()
    End Sub

    ' A FAVATO row: 1 date, 2 document, 3 contractor, 4 street, 6 city, 7 postal code, 10 NIP,
    ' 11 purchase kind, 12 rate, 13 net, 14 VAT.
    Private Shared Function Wiersz(dokument As String, nip As String, rodzaj As String, stawka As String, netto As String) As String
        ' The day is the document number's last character, so FV/2 gives 2024-03-02 and FV/11
        ' gives 2024-03-01. The name is quoted for its comma; with nip "" it reads "Firma , sp. z
        ' o.o.". Nr, Kraj and Email stay empty, and VAT is always 2.30.
        Return $"1,2024-03-0{dokument.Last},{dokument},""Firma {nip}, sp. z o.o."",Polna 1,,Kraków,30-001,,,{nip},{rodzaj},{stawka},{netto},2.30"
    End Function

    Private Function Importuj(rejestr As String, ParamArray wiersze() As String) As XElement
        Okno.Controls("ComboBox_Rejestr").Text = rejestr
        Wczytaj(Naglowek & vbLf & String.Join(vbLf, wiersze))
        Okno.Button_Zapisz.PerformClick()
        ' Read from disk, so only what the session saved is seen.
        Return XDocument.Load(Baza).Root.Element("Firma")
    End Function

    Private Shared Function Log() As String()
        ' The status lines, without the format codes that Form_Status_Dodaj_Opis strips.
        Return _Form_Status.Lista.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Straznik?.Dispose()
        Okno?.Close()
        ' _Form_Status is shared module state. Closing it means the next test's Log starts with a
        ' new window.
        _Form_Status?.Close()
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub Start_pokazuje_okno_glowne()
        Start()
        Assert.StartsWith("Import VAT z FAVATO.PL CSV [" & Module_JK_Licencja._Licencja_Wersja & " ver.", Okno.Text)
        Assert.Equal("Firma;CDN_Firma", Okno.ComboBox_Bazy_Wielofirmowosc.Text)
        Assert.Equal("Sprzedaż", Okno.Controls("ComboBox_Rejestr").Text)
        Assert.True(Okno.SS_Gorny.Visible AndAlso Okno.SS_Dolny.Visible)
        Assert.Empty(Komunikaty)
    End Sub

    <Fact>
    Public Sub Wczytanie_CSV_daje_piec_pierwszych_wierszy_wg_numeru()
        Start()
        ' Only the first five rows are kept, so FV/0 is dropped. They are sorted as text, which
        ' puts FV/11 before FV/3.
        Wczytaj(Naglowek & vbLf & String.Join(vbLf, From pomNumer In {"FV/3", "FV/1", "FV/11", "FV/1", "FV/4", "FV/0"} Select Wiersz(pomNumer, "", "", "23%", "1.00")))
        Assert.Equal({"FV/1", "FV/1", "FV/11", "FV/3", "FV/4"}, Okno._DataTable.Rows.Cast(Of DataRow).Select(Function(w) w(2)))
        Assert.Equal("Firma , sp. z o.o.", Okno._DataTable.Rows(0)(3))
        Assert.True(IsDBNull(Okno._DataTable.Rows(0)(5)))
        Assert.True(Okno.Button_Zapisz.Enabled)
        ' The schema.ini that is written for reading is gone afterwards.
        Assert.False(File.Exists(Path.Combine(Folder, "schema.ini")))
    End Sub

    <Fact>
    Public Sub Anulowanie_i_plik_bez_wierszy_nie_wlaczaja_importu()
        Start()
        ' Cancelling shows nothing. A file with only the header row gives one message and leaves
        ' import disabled.
        Wczytaj(Nothing)
        Assert.Empty(Komunikaty)
        Wczytaj(Naglowek)
        Assert.Single(Komunikaty)
        Assert.False(Okno.Button_Zapisz.Enabled)
    End Sub

    <Fact>
    Public Sub Import_do_sprzedazy_grupuje_wiersze_i_nie_dubluje_zapisow()
        Start()
        ' "526-000-12-46" has the digits 5260001246. Weighted 6 5 7 2 3 4 5 6 7, they sum to 127,
        ' and 127 mod 11 = 6, the last digit, so Finalny is 0. "12-34" is not ten digits and gives
        ' Finalny 1.
        Dim pomWiersze = {Wiersz("FV/2", "526-000-12-46", "", "23%", "100.00"), Wiersz("FV/1", "12-34", "", "ZW", "-50.00"),
                          Wiersz("FV/2", "526-000-12-46", "", "NIE PODLEGA", "30.00"), Wiersz("FV/3", "5260001246", "", "abc", "1.00"),
                          Wiersz("FV/1", "12-34", "", "23%", "-10.00")}
        Dim pomFirma = Importuj("Sprzedaż", pomWiersze)
        Dim pomZapisy = pomFirma.<VATClass>.ToDictionary(Function(z) z.<Dokument>.Value)
        Assert.Equal({"FV/1", "FV/2", "FV/3"}, pomZapisy.Keys.OrderBy(Function(k) k))
        Assert.All(pomZapisy.Values, Sub(z) Assert.Equal({"2", "SPRZEDAŻ", "przelew"}, {z.<Typ>.Value, z.<Rejestr>.Value, z...<Nazwa>.Value}))
        Assert.Equal("2024-03-02T00:00:00", pomZapisy("FV/2").<DataZap>.Value)
        ' NIE PODLEGA is stored as flag 4 with rate 0, and 23% as flag 2 with rate 23.
        Assert.Equal({"2 23 100.00 2.30", "4 0 30.00 2.30"}, pomZapisy("FV/2")...<VATElement>.Select(Function(el) $"{el.<Flaga>.Value} {el.<Stawka>.Value} {el.<Netto>.Value} {el.<VAT>.Value}").OrderBy(Function(el) el))
        ' FV/1's negative nets make it a correction, Korekta 1, and its ZW row has flag 1.
        Assert.Equal({"1", "1 2"}, {pomZapisy("FV/1").<Korekta>.Value, String.Join(" ", pomZapisy("FV/1")...<Flaga>.Select(Function(f) f.Value).OrderBy(Function(f) f))})
        ' FV/2 and FV/3 share one contractor, found by its acronym.
        Assert.Equal({"!NIEOKREŚLONY! 0", "1234 1", "5260001246 0"}, pomFirma.<Kontrahent>.Select(Function(k) $"{k.<Akronim>.Value} {k.<Finalny>.Value}").OrderBy(Function(k) k))
        Assert.Equal("5260001246", pomZapisy("FV/3").<Podmiot>.<NipE>.Value)
        Assert.Contains(Log(), Function(l) l.StartsWith("Błąd generowania zapisu VAT!"))
        Assert.False(Okno.Button_Zapisz.Enabled)
        Assert.Null(JK_OPT_Login)

        ' The second run of the same rows adds no entry and logs a duplicate message naming FV/1.
        pomFirma = Importuj("Sprzedaż", pomWiersze)
        Assert.Equal(3, pomFirma.<VATClass>.Count)
        Assert.Contains("Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): FV/1", Log())
    End Sub

    <Fact>
    Public Sub Import_do_zakupu_ustala_rodzaj_zakupu()
        Start()
        Dim pomZapis = Importuj("Zakup", Wiersz("FZ/1", "5260001246", "TOWARY", "23%", "1.00"), Wiersz("FZ/1", "5260001246", "USŁUGI", "23%", "1.00"),
                                Wiersz("FZ/1", "5260001246", "pozostałe wydatki", "23%", "1.00"), Wiersz("FZ/1", "5260001246", "inny", "23%", "1.00")).<VATClass>.Single
        Assert.Equal({"1", "ZAKUP"}, {pomZapis.<Typ>.Value, pomZapis.<Rejestr>.Value})
        ' Each of the four kinds gives a different RodzajZakupu, all in the one FZ/1 entry.
        Assert.Equal({"0", "1", "2", "4"}, pomZapis...<RodzajZakupu>.Select(Function(el) el.Value).OrderBy(Function(el) el))
    End Sub

    <Fact>
    Public Sub Opcja_tylko_NIEOKRESLONY_nie_dodaje_kontrahenta()
        Start()
        Dim pomByla As String = Nothing
        ' The options window's only combo is switched from its default "Nie" to "Tak" and saved.
        Akcje.Enqueue(Sub(pomOkno)
                          Dim pomKombo = Kontrolki(pomOkno).OfType(Of ComboBox).Single
                          pomByla = pomKombo.Text
                          pomKombo.SelectedItem = "Tak"
                          Kliknij(pomOkno, "Zapisz")
                      End Sub)
        Okno._Form_Opcje.PerformClick()
        Try
            Assert.Equal("Nie", pomByla)
            Dim pomFirma = Importuj("Sprzedaż", Wiersz("FV/1", "526-000-12-46", "", "23%", "1.00"))
            ' No new contractor is stored. The entry's own copy of !NIEOKREŚLONY! carries the
            ' row's NIP digits, name and address.
            Assert.Equal("", pomFirma.<Kontrahent>.Single.<NipE>.Value)
            Dim pomPodmiot = pomFirma.<VATClass>.<Podmiot>.Single
            Assert.Equal({"!NIEOKREŚLONY!", "5260001246", "Firma 526-000-12-46, sp. z o.o.", "Polna 1", "30-001", "Kraków"},
                         {pomPodmiot.<Akronim>.Value, pomPodmiot.<NipE>.Value, pomPodmiot.<Nazwa1>.Value, pomPodmiot...<Ulica>.Value, pomPodmiot...<KodPocztowyZKreska>.Value, pomPodmiot...<Miasto>.Value})
        Finally
            ' The setting lives in the user's registry and outlives the test, so it is reset here.
            JK_Rejestry.Rejestr_Zapisz("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", "Nie", False)
        End Try
    End Sub

    <Fact>
    Public Sub Zmiana_firmy_bez_licencji_nie_zmienia_polaczenia()
        File.WriteAllText(Baza, "<Baza><Firma Nazwa='A' Baza='CDN_A'/><Firma Nazwa='B' Baza='CDN_B'/></Baza>")
        Start()
        ' The stored companies are A and B. Selecting B under the demo licence opens no SQL
        ' connection and shows no message.
        Okno.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 1
        Assert.Null(Module_JK_Tabele.Connection_Baza)
        Assert.Empty(Komunikaty)
    End Sub
End Class
