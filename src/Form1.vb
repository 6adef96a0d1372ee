' Imports sales VAT register entries from a CSV file into the accounting database through its COM
' objects. Wczytaj_CSV writes a temporary schema.ini and reads the file through the OLE DB text
' driver into _DataTable. It enables Button_Zapisz only after a successful read, so Zapisz_CSV
' cannot post anything before a file is loaded. Zapisz_CSV logs in and runs Dodaj_Vat. Dodaj_Vat
' turns each run of adjacent rows that share column 0 into one VAT record with one element per
' row, resolves or creates the contractor, and saves each record through Zapisz_VAT after a
' duplicate check. The attribute IDs that Dodaj_Vat writes are looked up once in Form1_Load from
' codes stored as extra parameters.
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne

Public Class Form1

    ''' <summary>
    ''' Set nowhere in this form; it stays False.
    ''' </summary>
    Public GenerujDokumenty_BLAD As Boolean = False
    Public Form_Status As JK_Bibliotekax_4.JK_Form_Status = Nothing
    ''' <summary>
    ''' Progress window shown while a CSV is read and hidden at the end of both Wczytaj_CSV and
    ''' Zapisz_CSV.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Holds the rows of the last loaded CSV, with every column as text. Each load replaces it, and
    ''' Dodaj_Vat reads it.
    ''' </summary>
    Public _DataTable As New DataTable

    ''' <summary>
    ''' Collection object that Dodaj_KNT creates in the contractor session before it adds a new
    ''' contractor.
    ''' </summary>
    Private Podmioty As Object

    ''' <summary>
    ''' Set from the license in Form1_Load. Here it only changes the wording of the row-count
    ''' message; the actual row limit is the TOP 5 in the CSV query.
    ''' </summary>
    Public demo As Boolean = True
    Public _load As Boolean = True


    ''' <summary>
    ''' Session used by the contractor helpers. Dodaj_KNT and Uzyj_KNT_Nieokreslony replace it on
    ''' every call.
    ''' </summary>
    Dim sesja_KNT As CDNBase.AdoSession

    ''' <summary>
    ''' Attribute definition IDs resolved in Form1_Load. A value of 0 means the configured code was
    ''' not found, and Dodaj_Vat then adds no attribute of that kind.
    ''' </summary>
    Public _Atr_NR_ZAMOWIENIA_ID As Integer = 0
    Public _Atr_FPL_ID As Integer = 0


    ''' <summary>
    ''' Registers the extra parameters, prepares the shared connection module, and stops the process
    ''' if the form's Tag is False afterwards.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Kod atrybutu NR_ZAMOWIENIA", "podaj kod atrybutu!")
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Kod atrybutu Formy płatności", "podaj kod atrybutu!")

        ' A Yes/No parameter with default "Nie". When it reads "TAK", case-insensitively,
        ' Dodaj_KNT skips creating contractors altogether.
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", "Nie", "", JK_Bibliotekax_4.JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tak_Nie, "Tak", "Nie")

        JK_Bibliotekax_4.JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)


        ' These module flags are set before Ustal_Connection is called, so that call sees them.
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True, "KB;KP", True)

        ' End terminates the whole process at once, before the form is ever shown.
        If Me.Tag = False Then
            End
        End If
    End Sub

    ''' <summary>
    ''' Finishes start-up: it reads the license state, selects the company database and resolves the
    ''' two attribute IDs from their configured codes.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        TSL_Status.TextAlign = ContentAlignment.MiddleLeft


        demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo
        ' Stores, under "Parametry2", a value built from the current time and 12345 and passed
        ' twice through JK_Kr.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(JK_Bibliotekax_4.Module_JK_Funkcje.JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)

        JK_Bibliotekax_4.JK_Wielofirmowosc_Module.JK_OPT_Wielofirmowosc(Me, False)

        ' The attribute code comes from the extra parameter, trimmed, with single quotes doubled
        ' for the SQL literal. If no DefAtrybuty row matches, _Atr_NR_ZAMOWIENIA_ID stays 0.
        Dim _DefAtrybuty As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("DeA_DeAId", "cdn.DefAtrybuty", "DeA_Kod = '" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu NR_ZAMOWIENIA", False).ToString.Trim.Replace("'", "''") & "'", "", False, 0)
        If _DefAtrybuty.Rows.Count > 0 Then _Atr_NR_ZAMOWIENIA_ID = _DefAtrybuty.Rows(0).Item("DeA_DeAId")

        _DefAtrybuty = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("DeA_DeAId", "cdn.DefAtrybuty", "DeA_Kod = '" & JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Kod atrybutu Formy płatności", False).ToString.Trim.Replace("'", "''") & "'", "", False, 0)
        If _DefAtrybuty.Rows.Count > 0 Then _Atr_FPL_ID = _DefAtrybuty.Rows(0).Item("DeA_DeAId")


        ' Lets pending UI messages run before _load is cleared and the status label is reset.
        My.Application.DoEvents()

        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""


    End Sub


    ''' <summary>
    ''' Returns a contractor for a CSV row. It uses the !NIEOKREŚLONY! contractor when the parameter
    ''' says so or when creation fails. Otherwise it creates and saves a new contractor keyed by
    ''' NIP, or by a tick count when the NIP is missing or invalid. Dodaj_Vat calls it when looking
    ''' up an existing contractor throws.
    ''' </summary>
    Function Dodaj_KNT(ByVal pom_tab_TraNag_row As System.Data.DataRow) As CDNHeal.Kontrahent

        Dim pom_KNT As CDNHeal.Kontrahent = Nothing

        ' With the parameter set to TAK, no contractor is ever created. Every row that reaches
        ' here gets !NIEOKREŚLONY!, filled in with the row's data.
        If JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Używaj tylko kontrahenta !NIEOKREŚLONY! <Tak/Nie>", False).ToString.Trim.ToUpper = "TAK" Then
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)
            pom_KNT = Uzyj_KNT_Nieokreslony(pom_KNT, pom_tab_TraNag_row)
            Return pom_KNT
        End If


        ' Column 36 holds the NIP. Spaces and hyphens are removed, so "PL 123-456" becomes
        ' "PL123456".
        Dim Numer_NIP As String = (pom_tab_TraNag_row.Item(36) & "").ToString.Replace(" ", "").Replace("-", "").Trim

        sesja_KNT = JK_OPT_Login.CreateSession

        Try

            sesja_KNT = JK_OPT_Login.CreateSession

            Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
            pom_KNT = Podmioty.addNew

            ' JK_NIP_oddaj_Kraj yields the country prefix of the NIP. An empty result is turned
            ' into a single space because String.Replace throws on an empty search string; a space
            ' matches nothing, since spaces were already removed, and trims to an empty country.
            Dim _POM_Kraj_NIP As String = JK_Bibliotekax_4.JK_NIP.JK_NIP_oddaj_Kraj(Numer_NIP)
            If _POM_Kraj_NIP = "" Then _POM_Kraj_NIP = " "


            ' A result of 0 from SprawdzNIP counts as an invalid NIP. Clearing Numer_NIP sends the
            ' contractor down the Else branch with a tick-count acronym.
            If pom_KNT.NumerNIP.SprawdzNIP(_POM_Kraj_NIP.Trim, Numer_NIP.Replace(_POM_Kraj_NIP, "")) = 0 Then

                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & Numer_NIP & " !|Akronimem kontrahenta będzie: " & Now.Ticks, False, "", False, False)
                Numer_NIP = ""

            End If

            ' A valid NIP becomes the acronym, and the NIP is stored without its country prefix.
            ' This is the form that the Knt_Nip lookup in Dodaj_Vat searches for.
            If Numer_NIP <> "" Then

                pom_KNT.Akronim = Numer_NIP

                pom_KNT.NumerNIP.NIPKraj = _POM_Kraj_NIP.Trim
                pom_KNT.NumerNIP.NipE = Numer_NIP.Replace(_POM_Kraj_NIP, "")

                pom_KNT.NipE = Numer_NIP.Replace(_POM_Kraj_NIP, "")

                ' An EU country name found for a prefix other than PL marks the contractor with
                ' Export 3.
                If JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_POM_Kraj_NIP) <> "" And _POM_Kraj_NIP <> "PL" Then

                    pom_KNT.Export = 3

                End If

                ' Finalny is 0 for a contractor with a NIP and 1 for one without.
                pom_KNT.Finalny = 0

            Else

                pom_KNT.Akronim = Now.Ticks.ToString
                pom_KNT.Finalny = 1

            End If '    If Numer_NIP <> "" Then

            ' The name in column 27 is split into 50-character parts. A 120-character name gives
            ' characters 1–50, 51–100 and 101–120. Mid returns "" when the start lies past the
            ' end, so shorter names leave Nazwa2 and Nazwa3 empty.
            pom_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(27) & "").ToString, 1, 50)
            pom_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(27) & "").ToString, 51, 50)
            pom_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(27) & "").ToString, 101, 50)

            ' Address columns: 28 is the street, 29 the city, 30 the postal code, 32 the country
            ' and 33 the ISO country code.
            pom_KNT.Adres.Ulica = If((pom_tab_TraNag_row(28) & "").ToString, "")

            pom_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(30) & "").ToString

            pom_KNT.Adres.Miasto = (pom_tab_TraNag_row(29) & "").ToString

            pom_KNT.Adres.Kraj = (pom_tab_TraNag_row(32) & "").ToString

            pom_KNT.KrajISO = (pom_tab_TraNag_row(33) & "").ToString

            ' The save comes before the reload below, because the reload searches saved data by
            ' Knt_Kod.
            sesja_KNT.Save()

            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & (pom_tab_TraNag_row(27) & "").ToString, False, "", False, False)

            ' Reloads the saved contractor by its acronym, with quotes doubled, so the caller
            ' receives the stored object rather than the one just added.
            pom_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Replace(pom_KNT.Akronim, "'", "''") & "'")


        Catch ex As Exception

            ' Any failure in the Try block, including the save, falls back to !NIEOKREŚLONY!.
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & (pom_tab_TraNag_row(27) & "").ToString & "|Użyję kontrahenta: !NIEOKREŚLONY!", False, "", False, False)

            pom_KNT = Uzyj_KNT_Nieokreslony(pom_KNT, pom_tab_TraNag_row)


        End Try

        Return pom_KNT

    End Function


    ''' <summary>
    ''' Loads the !NIEOKREŚLONY! contractor in a fresh session and copies the row's NIP, name and
    ''' address onto it. The value passed in rKontrahent_KNT is overwritten and never read, and this
    ''' method saves nothing.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, ByVal pom_tab_TraNag_row As System.Data.DataRow) As CDNHeal.Kontrahent

        sesja_KNT = JK_OPT_Login.CreateSession

        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='!NIEOKREŚLONY!'")


        ' DBNull.ToString returns "", so an empty NIP column gives an empty NipE here.
        rKontrahent_KNT.NipE = pom_tab_TraNag_row(36).ToString.Replace(" ", "").Replace("-", "").Trim

        rKontrahent_KNT.Nazwa1 = Mid((pom_tab_TraNag_row(27) & "").ToString, 1, 50)
        rKontrahent_KNT.Nazwa2 = Mid((pom_tab_TraNag_row(27) & "").ToString, 51, 50)
        rKontrahent_KNT.Nazwa3 = Mid((pom_tab_TraNag_row(27) & "").ToString, 101, 50)

        rKontrahent_KNT.Adres.Ulica = If((pom_tab_TraNag_row(28) & "").ToString, "")

        rKontrahent_KNT.Adres.KodPocztowyZKreska = (pom_tab_TraNag_row(30) & "").ToString

        rKontrahent_KNT.Adres.Miasto = (pom_tab_TraNag_row(29) & "").ToString

        rKontrahent_KNT.Adres.Kraj = (pom_tab_TraNag_row(32) & "").ToString

        rKontrahent_KNT.KrajISO = (pom_tab_TraNag_row(33) & "").ToString

        Return rKontrahent_KNT
    End Function


    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_CSV()
    End Sub

    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        Zapisz_CSV()
    End Sub

    ''' <summary>
    ''' Runs the import only after automatic login with "KB;KP" succeeds. The progress window is
    ''' hidden either way.
    ''' </summary>
    Private Sub Zapisz_CSV()

        If Module_OPT_LogowanieAutomatyczne.JK_CDN_LogowanieAutomatyczne("KB;KP", Nothing) = True Then

            JK_Bibliotekax_4.Module_JK_Funkcje.JK_Powiedz(True)

            Dodaj_Vat()


            JK_Bibliotekax_4.Module_JK_Funkcje.JK_Powiedz(False)

            ' Disabled after a run, so the same table cannot be posted twice. Only a new
            ' successful Wczytaj_CSV enables it again.
            Button_Zapisz.Enabled = False

        End If


        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

    End Sub


    ''' <summary>
    ''' Switches the shared SQL connection to the company database chosen in the combo box; this
    ''' happens only for license versions above 1.
    ''' </summary>
    Private Sub ComboBox_Bazy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_Bazy_Wielofirmowosc.SelectedIndexChanged

        If JK_Bibliotekax_4.Module_JK_Licencja._Licencja_WersjaNr > 1 Then

            ' The combo text must contain ";" and the database name must come second. For "A;B"
            ' the catalog is "B". Text with no ";" makes Baza_Wybrana(1) throw.
            Dim Baza_Wybrana() As String = ComboBox_Bazy_Wielofirmowosc.Text.Split(";")

            Dim strConn As String = "Data Source=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer & ";Initial Catalog=" & Baza_Wybrana(1) & ";" & IIf(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Integrated_Security = True, "Integrated Security=True", "user id=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_User & ";password=" & JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Haslo).ToString

            ' Errors on close are ignored, so the switch also works when no connection is open
            ' yet.
            Try
                JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Close()
            Catch ex As Exception

            End Try


            JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza = New System.Data.SqlClient.SqlConnection(strConn)

            JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.Open()

            ' The shared command is rebuilt and bound to the new connection, with a 15-second
            ' timeout, so later statements run against the chosen database.
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command = New System.Data.SqlClient.SqlCommand

            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.Connection = JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            JK_Bibliotekax_4.Module_JK_Tabele.Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text


            JK_Bibliotekax_4.Module_JK_Tabele.Tabeal_STAT()

        End If


    End Sub

    ''' <summary>
    ''' Lets the user pick a CSV and loads it into _DataTable with all columns as text, sorted by
    ''' F2. On success it enables Button_Zapisz; on failure it shows the error.
    ''' </summary>
    Private Sub Wczytaj_CSV()

        _DataTable = New DataTable

        Button_Zapisz.Enabled = False

        ' FileName is preset to "*.csv". If the dialog is cancelled it stays "*.csv", and the
        ' check below skips loading.
        OpenFileDialog1.Filter = "Plik CSV|*.csv"
        OpenFileDialog1.FileName = "*.csv"

        OpenFileDialog1.ShowDialog()
        Me.Refresh()

        If OpenFileDialog1.FileName <> "*.csv" Then

            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try

                ' The OLE DB text driver reads schema.ini from the folder given as Data Source.
                ' The file is therefore written next to the CSV, and its section name must equal
                ' the CSV file name.
                Using fs As New IO.FileStream(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini", IO.FileMode.Create, IO.FileAccess.Write)
                    Using sw As New IO.StreamWriter(fs)


                        sw.WriteLine("[" & OpenFileDialog1.SafeFileName & "]") ' << change for other files
                        sw.WriteLine("Format=CSVDelimited")
                        sw.WriteLine("DecimalSymbol=.")
                        sw.WriteLine("DateTimeFormat=yyyy-MMM-dd") ' << change for other formats
                        ' Declares columns F0 through F50 as text, so values such as amounts and
                        ' dates reach _DataTable as strings. This is why Dodaj_Vat converts them
                        ' itself.
                        For i As Integer = 0 To 50
                            sw.WriteLine("Col" & i & "=F" & i & " Text Width 100")
                        Next

                        sw.Close()
                        sw.Dispose()
                    End Using
                    fs.Close()
                    fs.Dispose()
                End Using


                Dim strConn As String

                ' HDR=No treats the first line as data, and CharacterSet=65001 reads the file as
                ' UTF-8.
                strConn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & ";Extended Properties=""Text;HDR=No;IMEX=1;CharacterSet=65001"""

                Dim strSQL As String


                ' In demo mode the query returns at most the first 5 rows of the file.
                strSQL = "SELECT " & IIf(JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True, " TOP  5 ", "") & " * FROM [" & OpenFileDialog1.SafeFileName & "]   "

                Dim cnt As OleDb.OleDbConnection
                Dim cmd As OleDb.OleDbCommand
                Dim da As OleDb.OleDbDataAdapter

                cnt = New OleDb.OleDbConnection(strConn)
                cnt.Open()


                cmd = New OleDb.OleDbCommand(strSQL, cnt)
                da = New OleDb.OleDbDataAdapter(cmd)


                ' The Finally block closes the connection and deletes schema.ini even when Fill
                ' throws. The exception then reaches the outer Catch.
                Try
                    da.Fill(_DataTable)
                Finally

                    da.Dispose()
                    cmd.Dispose()
                    cnt.Close()
                    cnt.Dispose()

                    Try
                        System.IO.File.Delete(OpenFileDialog1.FileName.Replace(OpenFileDialog1.SafeFileName, "") & "schema.ini")
                    Catch ex As Exception
                        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                    End Try
                End Try

                ' "1=1" keeps every row. The table is reordered by F2, and Dodaj_Vat merges rows
                ' into one document only when they are adjacent with equal column 0. An empty file
                ' makes CopyToDataTable throw, so the button stays disabled.
                _DataTable = _DataTable.Select("1=1", "F2 ASC").CopyToDataTable


                Button_Zapisz.Enabled = True

            Catch ex As Exception

                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)

                JK_Bibliotekax_4.Module_Komunikat.JK_Komunikat(_Tlo.Czerwone, _Ikona.error, "Błąd", ex.Message)

            End Try

            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)


        End If

    End Sub

    ''' <summary>
    ''' Builds and saves the VAT records. Each row with a name in column 27 adds one element, and a
    ''' change of column 0 starts a new record and saves the previous one through Zapisz_VAT. Errors
    ''' are logged per row, and the loop continues.
    ''' </summary>
    Sub Dodaj_Vat()
        Dim DATA1 As DataTable = _DataTable

        If DATA1.Rows.Count > 0 Then

            dodajopis("Liczba dokumentów do przeniesienia: " & DATA1.Rows.Count & IIf(demo = True, " - wersja DEMO przenosi max 5 dokumentów.", ""))

            Dim licznik1 As Integer = 0
            Dim _last_Dokument As String = ""
            Dim POM_VATClass As CDNRVAT.VATClass

            For Each row As DataRow In DATA1.Rows

                ' Counts every row, including rows skipped for an empty name, so the "x z y"
                ' progress matches the table size.
                licznik1 += 1

                ' Rows without a contractor name in column 27 are skipped entirely. They neither
                ' start a document nor add an element.
                If IsDBNull(row.Item(27)) = False Then

                    dodajopis("(" & licznik1 & " z " & DATA1.Rows.Count & ") Generuję zapisy vat dla kontrahenta: " & row.Item(27))
                    TSL_Status.Text = "(" & licznik1 & " z " & DATA1.Rows.Count & ") Generuję zapisy vat dla kontrahenta: " & vbNewLine & row.Item(27)

                    My.Application.DoEvents()

                    Try

                        Dim pom_vatElement As CDNRVAT.VATElement

                        If _last_Dokument.Trim <> (row.Item(0) & "").trim Then


                            If _last_Dokument.Trim <> "" Then

                                ' Here POM_VATClass still holds the record built from the
                                ' previous document's rows.
                                Zapisz_VAT(POM_VATClass)

                            End If


                            ' Each document gets a new session. Because Zapisz_VAT saves
                            ' JK_OPT_Sesja, the previous record must be saved before this
                            ' reassignment.
                            JK_OPT_Sesja = JK_OPT_Login.CreateSession

                            POM_VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                            Dim pom_KNT As CDNHeal.Kontrahent

                            Try
                                ' With RadioButton1 checked, the contractor is looked up by the
                                ' code "Dz." followed by the document number. Otherwise the lookup
                                ' goes by NIP, or uses !NIEOKREŚLONY! when the NIP is empty. A
                                ' lookup that finds nothing throws, and the Catch creates the
                                ' contractor.
                                If RadioButton1.Checked = True Then

                                    pom_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='Dz." & row.Item(0).ToString.Replace("'", "''") & "'")

                                Else
                                    If (row.Item(36).ToString.Replace(" ", "").Replace("-", "").Trim <> "") Then

                                        ' The NIP is matched without its country prefix, as
                                        ' Dodaj_KNT stores it; VB's Replace leaves a NIP with no
                                        ' prefix as it is. An exception from either lookup hands
                                        ' the row to Dodaj_KNT.
                                        pom_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & Replace(row.Item(36).ToString.Replace(" ", "").Replace("-", ""), JK_Bibliotekax_4.JK_NIP.JK_NIP_oddaj_Kraj(row.Item(36).ToString.Trim), "").Trim.Replace("'", "''") & "'")

                                    Else

                                        pom_KNT = Uzyj_KNT_Nieokreslony(pom_KNT, row)

                                    End If

                                End If

                            Catch ex As Exception

                                pom_KNT = Dodaj_KNT(row)

                            End Try

                            POM_VATClass.Podmiot = pom_KNT

                            Try
                                ' Column 42 fills the order-number attribute and column 40 the
                                ' payment-form attribute. A failure here is only logged, and the
                                ' record is still built.
                                If _Atr_NR_ZAMOWIENIA_ID > 0 Then
                                    Dim _pomAT As CDNTwrb1.DokAtrybutClass = POM_VATClass.Atrybuty.AddNew

                                    _pomAT.DeAID = _Atr_NR_ZAMOWIENIA_ID
                                    _pomAT.Wartosc = (row.Item(42) & "").ToString

                                End If

                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                                dodajopis("#CBłąd generowania zapisu VAT! (_Atr_NR_ZAMOWIENIA_ID): " & ex.Message)

                            End Try

                            Try
                                If _Atr_FPL_ID > 0 Then
                                    Dim _pomAT As CDNTwrb1.DokAtrybutClass = POM_VATClass.Atrybuty.AddNew

                                    _pomAT.DeAID = _Atr_FPL_ID
                                    _pomAT.Wartosc = (row.Item(40) & "").ToString

                                End If

                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                                dodajopis("#CBłąd generowania zapisu VAT! (_Atr_FPL_ID): " & ex.Message)

                            End Try

                            POM_VATClass.Dokument = row.Item(0) & "".Trim

                            _last_Dokument = POM_VATClass.Dokument.Trim

                            ' Every record goes to the "SPRZEDAŻ" register with Typ 2. All three
                            ' dates come from column 1.
                            POM_VATClass.Typ = 2

                            POM_VATClass.Rejestr = "SPRZEDAŻ"


                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & POM_VATClass.Rejestr, False, "", False, False)

                            POM_VATClass.DataZap = row.Item(1)
                            POM_VATClass.DataOpe = row.Item(1)
                            POM_VATClass.DataWys = row.Item(1)

                            ' The payment form is always the one named 'przelew', whatever column
                            ' 40 holds.
                            POM_VATClass.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                            Try
                                ' Currency is set only for a non-empty code other than PLN. A
                                ' failed lookup drops the document: the outer Catch logs it, and
                                ' the record is not saved in PLN with foreign amounts.
                                If (JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row.Item(26), "") & "").ToString.Trim.ToUpper <> "PLN" And (JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row.Item(26), "") & "").ToString.Trim.ToUpper <> "" Then

                                    Dim pom_WAL As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & (row.Item(26) & "").ToString.Replace("'", "''") & "'")

                                    POM_VATClass.WalutaDoVAT = pom_WAL

                                End If

                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                                _last_Dokument = ""
                                Throw

                            End Try


                            Try


                                ' No address country, or Poland, means no OSS data. Otherwise, a
                                ' country that JK_Oddaj_Kraj_UE_ISO maps to an EU code sets the
                                ' OSS country and Export 10, and the OSS totals are recalculated.
                                ' Errors in this block are ignored.
                                If (POM_VATClass.PodAdres.Kraj = "") Or (POM_VATClass.PodAdres.Kraj.ToUpper() = "POLSKA") Or (POM_VATClass.PodAdres.Kraj.ToUpper() = "POLAND") Then
                                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                Else

                                    Dim pom_str As String = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(POM_VATClass.PodAdres.Kraj)

                                    POM_VATClass.KntNumerNIP.NIPKraj = pom_str

                                    If pom_str <> "" Then

                                        POM_VATClass.KodKrajuOSS = pom_str
                                        POM_VATClass.Export = 10

                                        POM_VATClass.PrzeliczAgregatyOSS()

                                    Else
                                        JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                    End If

                                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                                End If

                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                            End Try


                            ' Column 8 decides whether the record is a correction. The point is
                            ' replaced by a comma before CDbl, which parses by the current
                            ' culture, so this relies on a comma decimal separator. "-12.50"
                            ' becomes -12.5 and gives Korekta 1.
                            POM_VATClass.Korekta = IIf(CDbl(row.Item(8).ToString.Replace(".", ",")) < 0, 1, 0)

                            If POM_VATClass.Korekta = 1 Then

                            End If

                            Dim POM_KrajISO As String = (row.Item(33) & "").ToString.Trim.ToUpper
                            Dim POM_NIPnumer As String = (row.Item(36) & "").ToString.Trim

                            ' These rules run after the OSS block, so their Export values take
                            ' precedence: GB without a NIP gives 6, GB with a NIP gives 1, and CH
                            ' gives 3.
                            If POM_KrajISO = "GB" And POM_NIPnumer = "" Then
                                POM_VATClass.Export = 6
                            ElseIf POM_KrajISO = "GB" And POM_NIPnumer <> "" Then
                                POM_VATClass.Export = 1
                            ElseIf POM_KrajISO = "CH" Then
                                POM_VATClass.Export = 3
                            End If

                        End If

                        ' Every row adds an element to the current record, the first row of a
                        ' document included.
                        pom_vatElement = POM_VATClass.Elementy.AddNew

                        ' Column 12 holds the rate. "ZW" or "ZW." gives Flaga 1 and "NP" or "NP."
                        ' gives Flaga 4, both at rate 0. Any other value is numeric with Flaga 2,
                        ' so "23%" gives 23. A non-numeric value throws and is logged.
                        Select Case row.Item(12).ToString.ToUpper.Replace("%", "")
                            Case "ZW.", "ZW"
                                pom_vatElement.Flaga = 1
                                pom_vatElement.Stawka = 0
                            Case "NP.", "NP"
                                pom_vatElement.Flaga = 4
                                pom_vatElement.Stawka = 0
                            Case Else
                                pom_vatElement.Flaga = 2
                                pom_vatElement.Stawka = CDbl(row.Item(12).ToString.Replace(".", ",").Replace("%", ""))
                        End Select


                        ' Column 6 is the net amount and column 7 the VAT, converted with the same
                        ' point-to-comma replacement as column 8.
                        pom_vatElement.Netto = CDec(row.Item(6).ToString.Replace(".", ","))
                        pom_vatElement.VAT = CDec(row.Item(7).ToString.Replace(".", ","))


                    Catch ex As Exception


                        If IsNothing(ex.InnerException) = False Then

                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)


                        Else


                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)

                        End If


                    End Try

                End If

            Next

            ' The last document's record is still open.
            If _last_Dokument.Trim <> "" Then Zapisz_VAT(POM_VATClass)

            ' Logs out of the session opened by Zapisz_CSV once all rows are processed.
            Module_OPT_LogowanieAutomatyczne.Wylogowanie()

            My.Application.DoEvents()

        End If

        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub


    ''' <summary>
    ''' Saves the record unless a saved record duplicates it; then the listed documents are logged.
    ''' </summary>
    Private Sub Zapisz_VAT(ByVal POM_VATClass As CDNRVAT.VATClass)
        Try

            ' SprawdzDuplikatVATEx returns the matching documents as text; an empty string means
            ' no duplicate.
            Dim pom_string_duplik As String = POM_VATClass.SprawdzDuplikatVATEx(0)

            If pom_string_duplik = "" Then

                ' Saves JK_OPT_Sesja, the session Dodaj_Vat opened for this record. It has to run
                ' before Dodaj_Vat assigns the next session.
                JK_OPT_Sesja.Save()

                JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

            Else

                dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pom_string_duplik)
            End If
        Catch ex As Exception

            JK_Bibliotekax_4.Module_JK_Funkcje.oo()

            dodajopis("#CBłąd generowania zapisu VAT! - błąd kontroli duplikacji " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Another import pass over the same table. It keeps only rows with a rate in F12 and saves the
    ''' previous record inline. It also sets Termin from column 3 and chooses Export by a longer
    ''' country and NIP table.
    ''' </summary>
    Sub Dodaj_Vat1()
        ' Keeps rows whose F12 is not null. CopyToDataTable throws when no row qualifies.
        Dim DATA11 As DataTable = _DataTable.Select(" not f12 is null ").CopyToDataTable()

        If DATA11.Rows.Count > 0 Then


            dodajopis("Liczba dokumentów do przeniesienia: " & DATA11.Rows.Count & IIf(demo = True, " - wersja DEMO przenosi max 5 dokumentów.", ""))

            Dim licznik1 As Integer = -1
            Dim _last_Dokument As String = ""

            For Each row As DataRow In DATA11.Rows

                licznik1 += 1

                If IsDBNull(row.Item(27)) = False Then

                    dodajopis("Generuję zapisy vat dla kontrahenta: " & row.Item(27))
                    TSL_Status.Text = "Generuję zapisy vat dla kontrahenta: " & row.Item(27)


                    My.Application.DoEvents()

                    Try

                        ' Although declared inside the loop, POM_VATClass is a VB local with
                        ' procedure lifetime and no initializer. It therefore keeps the previous
                        ' iteration's record until a new document replaces it.
                        Dim POM_VATClass As CDNRVAT.VATClass

                        Dim pom_vatElement As CDNRVAT.VATElement

                        If _last_Dokument.Trim <> (row.Item(0) & "").trim Then


                            If _last_Dokument.Trim <> "" Then

                                Try

                                    Dim pom_string_duplik As String = POM_VATClass.SprawdzDuplikatVATEx(0)


                                    If pom_string_duplik = "" Then

                                        JK_OPT_Sesja.Save()

                                        JK_Bibliotekax_4.JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

                                    Else

                                        dodajopis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & pom_string_duplik)
                                    End If
                                Catch ex As Exception

                                    JK_Bibliotekax_4.Module_JK_Funkcje.oo()
                                    dodajopis("#CBłąd generowania zapisu VAT! - błąd kontroli duplikacji")

                                End Try

                            End If


                            JK_OPT_Sesja = JK_OPT_Login.CreateSession

                            POM_VATClass = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                            Dim pom_KNT As CDNHeal.Kontrahent

                            Try
                                If RadioButton1.Checked = True Then

                                    pom_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='Dz." & row.Item(0).ToString.Replace("'", "''") & "'")

                                Else
                                    If (row.Item(36).ToString.Replace(" ", "").Replace("-", "").Trim <> "") Then

                                        ' The NIP is matched with its country prefix removed, the
                                        ' same form Dodaj_KNT stores.
                                        pom_KNT = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip='" & row.Item(36).ToString.Replace(" ", "").Replace("-", "").Replace(JK_Bibliotekax_4.JK_NIP.JK_NIP_oddaj_Kraj(row.Item(36).ToString.Trim), "").Trim.Replace("'", "''") & "'")

                                    Else

                                        pom_KNT = Uzyj_KNT_Nieokreslony(pom_KNT, row)

                                    End If

                                End If
                            Catch ex As Exception

                                pom_KNT = Dodaj_KNT(row)

                            End Try

                            POM_VATClass.Podmiot = pom_KNT

                            ' Attribute values go to WartoscTxt. Failures are ignored silently.
                            Try
                                If _Atr_NR_ZAMOWIENIA_ID > 0 Then
                                    Dim _pomAT As CDNRVAT.AtrybutVATClass = POM_VATClass.Atrybuty.AddNew

                                    _pomAT.DeAID = _Atr_NR_ZAMOWIENIA_ID
                                    _pomAT.WartoscTxt = (row.Item(42) & "").ToString
                                End If
                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                            End Try

                            Try
                                If _Atr_FPL_ID > 0 Then
                                    Dim _pomAT As CDNRVAT.AtrybutVATClass = POM_VATClass.Atrybuty.AddNew

                                    _pomAT.DeAID = _Atr_FPL_ID
                                    _pomAT.WartoscTxt = (row.Item(40) & "").ToString
                                End If
                            Catch ex As Exception

                                JK_Bibliotekax_4.Module_JK_Funkcje.oo()

                            End Try

                            ' Unlike in Dodaj_Vat, a failed currency lookup here is not caught
                            ' locally. It reaches the row's Catch before _last_Dokument is
                            ' updated.
                            If (JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row(26), "") & "").ToString.Trim.ToUpper <> "PLN" And (JK_Bibliotekax_4.Module_JK_Funkcje.JK_Null(row(26), "") & "").ToString.Trim.ToUpper <> "" Then

                                Dim pom_WAL As CDNHeal.Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & (row(26) & "").ToString.Replace("'", "''") & "'")

                                POM_VATClass.WalutaDoVAT = pom_WAL

                            End If

                            POM_VATClass.Dokument = row.Item(0) & "".Trim

                            _last_Dokument = POM_VATClass.Dokument.Trim

                            POM_VATClass.Typ = 2

                            POM_VATClass.Rejestr = "SPRZEDAŻ"


                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#S    Ustawiono rejestr: " & POM_VATClass.Rejestr, False, "", False, False)


                            POM_VATClass.DataZap = row.Item(1)
                            POM_VATClass.DataOpe = row.Item(1)
                            POM_VATClass.DataWys = row.Item(1)

                            POM_VATClass.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")

                            ' The payment due date comes from column 3.
                            POM_VATClass.Termin = row.Item(3)

                            POM_VATClass.Korekta = IIf(CDbl(row.Item(8).ToString.Replace(".", ",")) < 0, 1, 0)

                            If POM_VATClass.Korekta = 1 Then

                            End If


                            ' Export rules, checked in order: GB, BE or DE without a NIP give 6.
                            ' GB with a NIP gives 1, and BE or DE with a NIP give 3. A non-EU
                            ' country with zero VAT in column 7 gives 1, an EU country with a NIP
                            ' gives 3, and any other row without a NIP gives 0.
                            If row.Item(33).ToString.Trim.ToUpper = "GB" And row.Item(36).ToString.Trim = "" Then
                                POM_VATClass.Export = 6
                            ElseIf row.Item(33).ToString.Trim.ToUpper = "BE" And row.Item(36).ToString.Trim = "" Then
                                POM_VATClass.Export = 6
                            ElseIf row.Item(33).ToString.Trim.ToUpper = "DE" And row.Item(36).ToString.Trim = "" Then
                                POM_VATClass.Export = 6
                            ElseIf row.Item(33).ToString.Trim.ToUpper = "GB" And row.Item(36).ToString.Trim <> "" Then
                                POM_VATClass.Export = 1
                            ElseIf row.Item(33).ToString.Trim.ToUpper = "BE" And row.Item(36).ToString.Trim <> "" Then
                                POM_VATClass.Export = 3
                            ElseIf row.Item(33).ToString.Trim.ToUpper = "DE" And row.Item(36).ToString.Trim <> "" Then
                                POM_VATClass.Export = 3
                            ElseIf JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(row.Item(33).ToString.Trim.ToUpper) = "" And CDbl(row.Item(7).ToString.Replace(".", ",")) = 0 Then
                                POM_VATClass.Export = 1
                            ElseIf JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(row.Item(33).ToString.Trim.ToUpper) <> "" And row.Item(36).ToString.Trim <> "" Then
                                POM_VATClass.Export = 3
                            ElseIf row.Item(36).ToString.Trim = "" Then
                                POM_VATClass.Export = 0
                            End If


                        End If

                        pom_vatElement = POM_VATClass.Elementy.AddNew

                        ' The rate is always parsed as a number here, so values such as "ZW" throw
                        ' and are logged by the row's Catch.
                        pom_vatElement.Stawka = CDbl(row.Item(12).ToString.Replace(".", ",").Replace("%", ""))

                        pom_vatElement.Netto = CDec(row.Item(6).ToString.Replace(".", ","))
                        pom_vatElement.VAT = CDec(row.Item(7).ToString.Replace(".", ","))



                    Catch ex As Exception


                        If IsNothing(ex.InnerException) = False Then

                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message & vbCrLf & ex.InnerException.Message)


                        Else


                            dodajopis("#CBłąd generowania zapisu VAT! " & vbCrLf & ex.Message)

                        End If


                    End Try

                End If

            Next


            Module_OPT_LogowanieAutomatyczne.Wylogowanie()

            My.Application.DoEvents()

        End If

        TSL_Status.Visible = True
        TSL_Status.Text = ""


    End Sub


    ''' <summary>
    ''' Writes the full message to the status form. On the status bar it shows the message without a
    ''' leading "#C" or "#P", so "#CBłąd" appears as "Błąd". Other prefixes, such as "#S", are shown
    ''' unchanged.
    ''' </summary>
    Public Sub dodajopis(ByVal opis As String)
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(opis, False, "", False, False)

        If Mid(opis, 1, 2) = "#C" Or Mid(opis, 1, 2) = "#P" Then opis = Mid(opis, 3)

        TSL_Status.Text = opis

    End Sub


    ''' <summary>
    ''' Disables saving, so after this selection changes the file must be loaded again before
    ''' posting.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs)
        Button_Zapisz.Enabled = False
    End Sub
End Class
