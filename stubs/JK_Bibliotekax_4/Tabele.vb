' Replaces the maker's library JK_Bibliotekax_4 (it can't be had): the connection to the company
' database and the company list. PostgreSQL, through Npgsql, stands in for the ERP host's MS SQL
' Server, which can't run here.

Imports System.Data.Common
Imports Npgsql

Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean = True
    Public _Serwer As String = ""
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Integrated_Security As Boolean
    Public Connection_Baza As DbConnection
    Public Tabela_WykonajPolecenie_Baza_Command As DbCommand

    Private _Forma As Form_Pusta

    ''' <summary>
    ''' Connects to the database named in the settings and sets Forma.Tag to True. When that fails
    ''' it says why and opens the settings dialog, and tries again; cancelling sets Forma.Tag to
    ''' False. Without a user name the server's own sign-in of the system user is used.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal Forma As Form_Pusta, ByVal Par2 As Boolean, ByVal Moduly As String, ByVal Par4 As Boolean)
        With JK_Module1.MyApp_Par_Dodatkowe
            .AddNew("Serwer", "localhost")
            .AddNew("Baza", "")
            .AddNew("Użytkownik", "")
            .AddNew("Hasło", "")
        End With
        _Forma = Forma
        Do
            Try
                _Serwer = JK_Rejestry.Rejestr_Odczytaj("Serwer", False)
                _Serwer_User = JK_Rejestry.Rejestr_Odczytaj("Użytkownik", False)
                _Serwer_Haslo = JK_Rejestry.Rejestr_Odczytaj("Hasło", False)
                _Serwer_Integrated_Security = (_Serwer_User = "")
                Dim b As New NpgsqlConnectionStringBuilder With {.Host = _Serwer, .Database = JK_Rejestry.Rejestr_Odczytaj("Baza", False), .PersistSecurityInfo = True}
                If Not _Serwer_Integrated_Security Then
                    b.Username = _Serwer_User
                    b.Password = _Serwer_Haslo
                End If
                Connection_Baza = New NpgsqlConnection(b.ToString)
                Connection_Baza.Open()
                Tabela_WykonajPolecenie_Baza_Command = Connection_Baza.CreateCommand
                Tabeal_STAT()
                Forma.Tag = True
                Exit Sub
            Catch ex As Exception
                Module_Komunikat.JK_Komunikat(_Tlo.Czerwone, _Ikona.error, "Błąd połączenia z bazą", ex.Message)
                If Not JK_Module1.MyApp_Par_Dodatkowe.Pokaz() Then
                    Forma.Tag = False
                    Exit Sub
                End If
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' SELECT Pola FROM Tabela [WHERE Warunek] [ORDER BY Sortuj] on Connection_Baza. The last two
    ''' arguments are the maker's; the replacement does not use them.
    ''' </summary>
    Public Function Tabela_Select(ByVal Pola As String, ByVal Tabela As String, ByVal Warunek As String, ByVal Sortuj As String, ByVal Par5 As Boolean, ByVal Par6 As Integer) As DataTable
        Tabela_WykonajPolecenie_Baza_Command.CommandText = "SELECT " & Pola & " FROM " & Tabela & If(Warunek <> "", " WHERE " & Warunek, "") & If(Sortuj <> "", " ORDER BY " & Sortuj, "")
        Dim t As New DataTable
        Using r As DbDataReader = Tabela_WykonajPolecenie_Baza_Command.ExecuteReader
            t.Load(r)
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Shows the server and database in use in the form's SS_Gorny.
    ''' </summary>
    Public Sub Tabeal_STAT()
        _Forma.SS_Gorny.Items.Clear()
        _Forma.SS_Gorny.Items.Add("Serwer: " & _Serwer & "   Baza: " & Connection_Baza.Database)
    End Sub

End Module

Public Module JK_Wielofirmowosc_Module

    ''' <summary>
    ''' Fills the form's ComboBox_Bazy_Wielofirmowosc with a "name;database" entry for each
    ''' database on the server and selects the one in use.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal Forma As Object, ByVal Par2 As Boolean)
        Dim cb As ComboBox = Forma.ComboBox_Bazy_Wielofirmowosc
        cb.Items.Clear()
        For Each r As DataRow In Module_JK_Tabele.Tabela_Select("datname", "pg_database", "NOT datistemplate AND datname <> 'postgres'", "datname", False, 0).Rows
            cb.Items.Add(r(0) & ";" & r(0))
        Next
        cb.SelectedIndex = cb.FindStringExact(Module_JK_Tabele.Connection_Baza.Database & ";" & Module_JK_Tabele.Connection_Baza.Database)
    End Sub

End Module
