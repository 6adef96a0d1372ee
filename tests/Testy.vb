Imports JK_Bibliotekax_4
Imports JK_ImportVAT_CSV_Obnobex
Imports Npgsql
Imports NUnit.Framework

<Assembly: Apartment(Threading.ApartmentState.STA)>

''' <summary>
''' The program's jobs, run as a user runs them, against the database that przygotuj_baze.sh made.
''' </summary>
<TestFixture, Timeout(60000)>
Public Class Testy

    Private Const Polaczenie As String = "Host=localhost;Database=firma;Username=jk;Password=jk"

    <SetUp>
    Public Sub Przygotuj()
        ' Each test starts from a freshly built cdn schema: CASCADE drops every object in it, then
        ' cdn.sql from the test output folder recreates it, so no rows from an earlier test
        ' remain.
        Sql("DROP SCHEMA IF EXISTS cdn CASCADE")
        Sql(IO.File.ReadAllText(IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "cdn.sql")))
        ' The values are bound by position to @p0 and @p1 through Sql. The startup test compares
        ' the ids these two rows receive with the ids the form reads.
        Sql("INSERT INTO cdn.DefAtrybuty (DeA_Kod) VALUES (@p0), (@p1)", "FORMA_PLATNOSCI", "NR_ZAMOWIENIA")
        ' These settings are written again before every test. That undoes the tests that store a
        ' wrong password or switch the NIEOKREŚLONY option.
        For Each u As String() In {({"Serwer", "localhost"}), ({"Baza", "firma"}), ({"Użytkownik", "jk"}), ({"Hasło", "jk"}),
                                   ({"Kod atrybutu NR_ZAMOWIENIA", "NR_ZAMOWIENIA"}), ({"Kod atrybutu Formy płatności", "FORMA_PLATNOSCI"}),
                                   ({"Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", "Nie"})}
            JK_Rejestry.Rejestr_Zapisz(u(0), u(1), False)
        Next
    End Sub

    <Test>
    Public Sub Start_czyta_atrybuty_i_liste_firm()
        Using f As Form1 = Start()
            Assert.AreEqual(Sql("SELECT DeA_DeAId FROM cdn.DefAtrybuty WHERE DeA_Kod = 'NR_ZAMOWIENIA'"), f._Atr_NR_ZAMOWIENIA_ID)
            Assert.AreEqual(Sql("SELECT DeA_DeAId FROM cdn.DefAtrybuty WHERE DeA_Kod = 'FORMA_PLATNOSCI'"), f._Atr_FPL_ID)
            ' The expected text is the database name on both sides of a semicolon.
            Assert.AreEqual("firma;firma", f.ComboBox_Bazy_Wielofirmowosc.Text)
            StringAssert.Contains("Baza: firma", f.SS_Gorny.Items(0).Text)
        End Using
    End Sub

    <Test>
    Public Sub Zle_haslo_otwiera_opcje_i_laczy_po_poprawieniu()
        ' The wrong password is stored before connecting, so two modal windows are expected in
        ' turn. The first is accepted as it is. In the second, the control named Hasło is set back
        ' to the right value and accepted.
        JK_Rejestry.Rejestr_Zapisz("Hasło", "złe", False)
        Dim f As New Form_Pusta
        ' Odpowiedz has to be started before the blocking call, so its timer is already running
        ' when Ustal_Connection opens its modal windows.
        Odpowiedz(Sub(k) k.AcceptButton.PerformClick(),
                  Sub(o)
                      o.Controls.Find("Hasło", True)(0).Text = "jk"
                      o.AcceptButton.PerformClick()
                  End Sub)
        Module_JK_Tabele.Ustal_Connection(f, True, "KB;KP", True)
        ' The test treats True in the form's Tag as the outcome of a successful connection.
        Assert.AreEqual(True, f.Tag)
        Assert.AreEqual("jk", JK_Rejestry.Rejestr_Odczytaj("Hasło", False))
        Assert.AreEqual("firma", Module_JK_Tabele.Connection_Baza.Database)
    End Sub

    <Test>
    Public Sub Zmiana_firmy_zatrzymuje_licencja()
        Using f As Form1 = Start()
            Dim przed = Module_JK_Tabele.Connection_Baza
            ' Going through -1 and back to 0 changes SelectedIndex twice, as if the company were
            ' picked again. AreSame then checks that the connection object was not replaced.
            f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = -1
            f.ComboBox_Bazy_Wielofirmowosc.SelectedIndex = 0
            Assert.AreSame(przed, Module_JK_Tabele.Connection_Baza)
        End Using
    End Sub

    <Test>
    Public Sub Wczytanie_pliku_demo_5_wierszy_wg_F2()
        Using f As Form1 = Start()
            ' Six lines are written, and the assertion expects five, ordered by the second field.
            ' FV/0 has the lowest value there yet is dropped, so the cut to five is taken in file
            ' order before sorting. FV/1's name is a quoted field holding a comma and doubled
            ' quotes.
            Dim p As String = Plik(Dok("FV/9", "2026-01-19", "1.00", "0.23", "1.23", "23", "PLN", "Ostatni", "Polska", "PL", ""),
                                   Dok("FV/1", "2026-01-11", "1.00", "0.23", "1.23", "23", "PLN", """Alfa, """"A"""" sp. z o.o.""", "Polska", "PL", ""),
                                   Dok("FV/2", "2026-01-12", "1.00", "0.23", "1.23", "23", "PLN", "", "Polska", "PL", ""),
                                   Dok("FV/3", "2026-01-13", "1.00", "0.23", "1.23", "23", "PLN", "C", "Polska", "PL", ""),
                                   Dok("FV/4", "2026-01-14", "1.00", "0.23", "1.23", "23", "PLN", "D", "Polska", "PL", ""),
                                   Dok("FV/0", "2026-01-10", "1.00", "0.23", "1.23", "23", "PLN", "E", "Polska", "PL", ""))
            Wczytaj(f, p)
            ' Rows(1) is FV/2 after sorting. Its name field is empty, so it is expected to come
            ' back as DBNull.
            Assert.AreEqual("FV/1 FV/2 FV/3 FV/4 FV/9", String.Join(" ", f._DataTable.AsEnumerable.Select(Function(r) r(0))))
            Assert.AreEqual("Alfa, ""A"" sp. z o.o.", f._DataTable.Rows(0)(27))
            Assert.IsTrue(IsDBNull(f._DataTable.Rows(1)(27)))
            Assert.IsTrue(f.Button_Zapisz.Enabled)
            ' The file's own folder holds only the CSV, so any schema.ini there would have been
            ' left by the load.
            Assert.IsFalse(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(p), "schema.ini")))
        End Using
    End Sub

    <Test>
    Public Sub Pusty_plik_pokazuje_blad()
        Using f As Form1 = Start()
            Dim komunikat As String = ""
            ' Plik() with no arguments writes an empty file. The first modal window is the file
            ' dialog. The second is the message box, whose caption is kept for the assertion.
            Odpowiedz(Sub(d) Odpowiedz_Plik(d, Plik()), Sub(k)
                                                          komunikat = k.Text
                                                          k.AcceptButton.PerformClick()
                                                      End Sub)
            f.Button_Wczytaj.PerformClick()
            Assert.AreEqual("Błąd", komunikat)
            Assert.IsFalse(f.Button_Zapisz.Enabled)
        End Using
    End Sub

    <Test>
    Public Sub Import_zapisuje_dokumenty_i_odrzuca_duplikaty()
        Using f As Form1 = Start()
            ' The two FV/1 lines (23% and ZW) are expected to form one document with two VAT
            ' lines, netting 100 + 50 = 150. FV/3, with negative amounts and no currency, becomes
            ' a PLN correction. FV/4, in currency XYZ, is not saved and is reported in the status
            ' text.
            Dim p As String = Plik(Dok("FV/1", "2026-01-10", "100.00", "23.00", "123.00", "23%", "PLN", "Alfa", "Polska", "PL", "526-025-02-74"),
                                   Dok("FV/1", "2026-01-10", "50.00", "0.00", "50.00", "ZW", "PLN", "Alfa", "Polska", "PL", "526-025-02-74"),
                                   Dok("FV/2", "2026-01-11", "200.00", "0.00", "200.00", "NP", "EUR", "Beta GmbH", "Niemcy", "DE", "DE123456789"),
                                   Dok("FV/3", "2026-01-12", "-10.00", "-2.30", "-12.30", "23", "", "Jan Kowalski", "Polska", "PL", ""),
                                   Dok("FV/4", "2026-01-13", "10.00", "0.00", "10.00", "NP", "XYZ", "Alfa", "Polska", "PL", "526-025-02-74"))
            Wczytaj(f, p)
            f.Button_Zapisz.PerformClick()
            Assert.AreEqual("FV/1:PLN:0::0:150.00:23.00:Alfa:2 FV/2:EUR:10:DE:0:200.00:0.00:Beta GmbH:3 FV/3:PLN:0::1:-10.00:-2.30:Jan Kowalski:1",
                            Sql("SELECT string_agg(concat_ws(':', VaN_Dokument, VaN_Waluta, VaN_Export, VaN_KodKrajuOSS, VaN_Korekta, VaN_RazemNetto, VaN_RazemVAT, VaN_PodNazwa, VaN_PodId), ' ' ORDER BY VaN_Dokument) FROM cdn.VatNag"))
            Assert.AreEqual("FV/1:2:23.00:100.00 FV/1:1:0.00:50.00 FV/2:4:0.00:200.00 FV/3:2:23.00:-10.00",
                            Sql("SELECT string_agg(concat_ws(':', VaN_Dokument, VaT_Flaga, VaT_Stawka, VaT_Netto), ' ' ORDER BY VaT_VaTId) FROM cdn.VatTab JOIN cdn.VatNag ON VaN_VaNId = VaT_VaNId"))
            Assert.AreEqual("FV/1:FORMA_PLATNOSCI:przelew FV/1:NR_ZAMOWIENIA:ZAM-FV/1",
                            Sql("SELECT string_agg(concat_ws(':', VaN_Dokument, DeA_Kod, DAt_WartoscTxt), ' ' ORDER BY VaN_Dokument, DeA_Kod) FROM cdn.DokAtrybuty JOIN cdn.VatNag ON VaN_VaNId = DAt_VaNId JOIN cdn.DefAtrybuty ON DeA_DeAId = DAt_DeAId WHERE VaN_Dokument = 'FV/1'"))
            ' The dashed NIP is stored as digits only, in both code and NIP. DE123456789 is split
            ' into country DE and number 123456789.
            Assert.AreEqual("5260250274:5260250274::0 DE123456789:123456789:DE:3",
                            Sql("SELECT string_agg(concat_ws(':', Knt_Kod, Knt_Nip, Knt_NipKraj, Knt_Export), ' ' ORDER BY Knt_KntId) FROM cdn.Kontrahenci WHERE Knt_KntId > 1"))
            StringAssert.Contains("WNa_Symbol='XYZ'", Module_Form_Status.Form_Status.RTB_Opis.Text)

            ' Importing the same file a second time must add nothing: counts stay at 3 documents
            ' and 2 contractors, and the duplicates are named.
            Wczytaj(f, p)
            f.Button_Zapisz.PerformClick()
            Assert.AreEqual(3, Sql("SELECT count(*) FROM cdn.VatNag"))
            Assert.AreEqual(2, Sql("SELECT count(*) FROM cdn.Kontrahenci WHERE Knt_KntId > 1"))
            StringAssert.Contains("duplikacja z dokumentem(ami): FV/3", Module_Form_Status.Form_Status.RTB_Opis.Text)
            StringAssert.Contains("duplikacja z dokumentem(ami): FV/1", Module_Form_Status.Form_Status.RTB_Opis.Text)
        End Using
    End Sub

    <Test>
    Public Sub Import_kontrahenci_i_kody_eksportu()
        ' Two contractors exist beforehand. The expected ids trace the matching. A/1 matches id 2
        ' by its NIP without dashes. A/5 matches id 3 once the DE prefix, spaces and dashes are
        ' removed. A/2 and A/3 get new contractors 4 and 5. A/4, with no NIP, goes to id 1.
        Sql("INSERT INTO cdn.Kontrahenci (Knt_Kod, Knt_Nip) VALUES (@p0, @p1), (@p2, @p3)", "ALFA", "5260250274", "BETA", "123456789")
        Using f As Form1 = Start()
            Wczytaj(f, Plik(Dok("A/1", "2026-02-01", "1.00", "0.23", "1.23", "23", "PLN", "Alfa", "Polska", "PL", "526-025-02-74"),
                            Dok("A/2", "2026-02-02", "1.00", "0.23", "1.23", "23", "PLN", "Zły NIP", "Polska", "PL", "1234567890"),
                            Dok("A/3", "2026-02-03", "1.00", "0.00", "1.00", "NP", "GBP", "Brit Ltd", "Wielka Brytania", "GB", "GB123456"),
                            Dok("A/4", "2026-02-04", "1.00", "0.00", "1.00", "NP", "CHF", "Swiss AG", "Szwajcaria", "CH", ""),
                            Dok("A/5", "2026-02-05", "1.00", "0.00", "1.00", "NP", "EUR", "Beta GmbH", "Niemcy", "DE", "DE 123-456-789")))
            f.Button_Zapisz.PerformClick()
        End Using
        Assert.AreEqual("A/1:0:2 A/2:0:4 A/3:1:5 A/4:3:1 A/5:0:3",
                        Sql("SELECT string_agg(concat_ws(':', VaN_Dokument, VaN_Export, VaN_PodId), ' ' ORDER BY VaN_Dokument) FROM cdn.VatNag"))
        ' For the invalid NIP, the new contractor is expected with Knt_Finalny 1, an empty NIP and
        ' an 18-character code.
        Assert.AreEqual("1::18", Sql("SELECT concat_ws(':', Knt_Finalny, Knt_Nip, length(Knt_Kod)) FROM cdn.Kontrahenci WHERE Knt_Nazwa1 = 'Zły NIP'"))
        StringAssert.Contains("Błędny NIP: 1234567890", Module_Form_Status.Form_Status.RTB_Opis.Text)
    End Sub

    <Test>
    Public Sub Opcje_zmieniaja_ustawienie_ktore_czyta_import()
        Using f As Form1 = Start()
            ' The options window gets the combo set to Tak and is accepted. The import that
            ' follows must then attach the document to !NIEOKREŚLONY! and keep Gamma and its NIP
            ' only on the document, leaving one contractor in total.
            Odpowiedz(Sub(o)
                          CType(o.Controls.Find("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", True)(0), ComboBox).SelectedItem = "Tak"
                          o.AcceptButton.PerformClick()
                      End Sub)
            f._Form_Opcje.PerformClick()
            Wczytaj(f, Plik(Dok("FV/1", "2026-01-10", "1.00", "0.23", "1.23", "23", "PLN", "Gamma", "Polska", "PL", "999")))
            f.Button_Zapisz.PerformClick()
        End Using
        Assert.AreEqual("!NIEOKREŚLONY!:Gamma:999", Sql("SELECT concat_ws(':', Knt_Kod, VaN_PodNazwa, VaN_PodNip) FROM cdn.VatNag JOIN cdn.Kontrahenci ON Knt_KntId = VaN_PodId"))
        Assert.AreEqual(1, Sql("SELECT count(*) FROM cdn.Kontrahenci"))
    End Sub

    ''' <summary>
    ''' Form1 as the startup makes and shows it.
    ''' </summary>
    Private Function Start() As Form1
        Dim f As New Form1
        ' DoEvents lets queued window messages run before the test reads the form's state.
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' "Otwórz plik XLS", with the file chosen in the dialog.
    ''' </summary>
    Private Sub Wczytaj(ByVal f As Form1, ByVal Sciezka As String)
        Odpowiedz(Sub(d) Odpowiedz_Plik(d, Sciezka))
        f.Button_Wczytaj.PerformClick()
    End Sub

    Private Sub Odpowiedz_Plik(ByVal Okno As Form, ByVal Sciezka As String)
        ' The controls are found by their visible texts, the "*.csv" filter in the file-name combo
        ' and the "Open" caption, so other dialog captions would make First throw.
        Szukaj(Of ComboBox)(Okno).First(Function(c) c.Text = "*.csv").Text = Sciezka
        Szukaj(Of Button)(Okno).First(Function(b) b.Text = "Open").PerformClick()
    End Sub

    Private Function Szukaj(Of T As Control)(ByVal c As Control) As IEnumerable(Of T)
        ' The search is recursive: the direct children of type T come first, then all descendants.
        ' It is lazy, so First stops at the first match.
        Return c.Controls.OfType(Of T).Concat(c.Controls.Cast(Of Control).SelectMany(Function(d) Szukaj(Of T)(d)))
    End Function

    ''' <summary>
    ''' Answers the modal windows that the code under test opens next, one action a window, in turn.
    ''' </summary>
    Private Sub Odpowiedz(ByVal ParamArray Akcje() As Action(Of Form))
        ' The timer ticks on the UI thread, so it also fires inside a modal window's message loop.
        ' Each tick takes the newest modal form not yet answered.
        Dim i As Integer = 0
        Dim ostatnie As New List(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim o As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso Not ostatnie.Contains(x))
                               If o Is Nothing Then Return
                               ' Remembering answered forms stops a window that is still open from
                               ' getting the next action.
                               ostatnie.Add(o)
                               i += 1
                               ' The timer is disposed before the last action runs, so a window
                               ' opened by that action is not answered. If fewer windows appear
                               ' than there are actions, the timer keeps ticking.
                               If i = Akcje.Length Then t.Dispose()
                               Akcje(i - 1)(o)
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' A CSV file of these lines in a folder of its own.
    ''' </summary>
    Private Function Plik(ByVal ParamArray Wiersze() As String) As String
        ' GetRandomFileName gives a new folder on each call, so the CSV is the only file in its
        ' folder.
        Dim p As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName, "sprzedaz.csv")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(p))
        IO.File.WriteAllLines(p, Wiersze)
        Return p
    End Function

    Private Function Dok(ByVal Nr As String, ByVal Data As String, ByVal Netto As String, ByVal VAT As String, ByVal Brutto As String, ByVal Stawka As String, ByVal Waluta As String, ByVal Nazwa As String, ByVal Kraj As String, ByVal ISO As String, ByVal NIP As String) As String
        ' The array holds 44 fields (indexes 0 to 43). Unset entries are Nothing and join as empty
        ' fields. Values are not quoted, so a value containing a comma must be passed already
        ' quoted. For FV/1, field 42 becomes ZAM-FV/1, the NR_ZAMOWIENIA value the import test
        ' expects.
        Dim k(43) As String
        k(0) = Nr : k(1) = Data : k(6) = Netto : k(7) = VAT : k(8) = Brutto : k(12) = Stawka : k(26) = Waluta : k(27) = Nazwa
        k(28) = "Długa 1" : k(29) = "Miasto" : k(30) = "00-001" : k(32) = Kraj : k(33) = ISO : k(36) = NIP : k(40) = "przelew" : k(42) = "ZAM-" & Nr
        Return String.Join(",", k)
    End Function

    Private Function Sql(ByVal Polecenie As String, ByVal ParamArray Wartosci() As Object) As Object
        ' Each call opens its own connection and binds the values as p0, p1 and so on, in order.
        ' ExecuteScalar returns the first column of the first row; commands without rows give no
        ' value.
        Using c As New NpgsqlConnection(Polaczenie), k As New NpgsqlCommand(Polecenie, c)
            c.Open()
            For i As Integer = 0 To Wartosci.Length - 1
                k.Parameters.AddWithValue("p" & i, Wartosci(i))
            Next
            Return k.ExecuteScalar()
        End Using
    End Function

End Class
