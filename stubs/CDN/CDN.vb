' Plain stand-in of the ERP host's COM API (the host is another program and can't run here). It
' keeps the host's data in the company database that the program connects to (schema cdn, see
' cdn.sql) and has only the members that the program calls.

Imports Npgsql

Namespace CDNBase

    ''' <summary>
    ''' A login to the host for one company database.
    ''' </summary>
    Public Class Login

        Private ReadOnly Polaczenie As String

        ''' <summary>
        ''' Throws when the database can't be reached or holds no host data.
        ''' </summary>
        Public Sub New(ByVal Polaczenie As String)
            Me.Polaczenie = Polaczenie
            Using c = Polacz(), k As New NpgsqlCommand("SELECT count(*) FROM cdn.Kontrahenci", c)
                k.ExecuteScalar()
            End Using
        End Sub

        Friend Function Polacz() As NpgsqlConnection
            Dim c As New NpgsqlConnection(Polaczenie)
            c.Open()
            Return c
        End Function

        Public Function CreateSession() As AdoSession
            Return New AdoSession(Me)
        End Function

    End Class

    ''' <summary>
    ''' Hands out the host's collections; Save writes what was added through them.
    ''' </summary>
    Public Class AdoSession

        Friend ReadOnly Login As Login
        Friend ReadOnly Nowe As New List(Of Obiekt)

        Friend Sub New(ByVal Login As Login)
            Me.Login = Login
        End Sub

        Public Function CreateObject(ByVal ProgID As String) As Object
            Select Case ProgID
                Case "CDN.Kontrahenci" : Return New Kolekcja(Of CDNHeal.Kontrahent)(Me, "cdn.Kontrahenci")
                Case "CDN.RejestryVat" : Return New Kolekcja(Of CDNRVAT.VATClass)(Me, "cdn.VatNag")
                Case "CDN.Waluty" : Return New Kolekcja(Of CDNHeal.Waluta)(Me, "cdn.WalNazwy")
                Case "CDN.FormyPlatnosci" : Return New Kolekcja(Of CDNHeal.FormaPlatnosci)(Me, "cdn.FormyPlatnosci")
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & ProgID)
        End Function

        ''' <summary>
        ''' Writes, in one transaction, the objects added in this session. Loaded objects are not
        ''' written, changed or not.
        ''' </summary>
        Public Sub Save()
            Using c = Login.Polacz(), t = c.BeginTransaction()
                For Each o As Obiekt In Nowe
                    o.Zapisz(c)
                Next
                t.Commit()
            End Using
            Nowe.Clear()
        End Sub

    End Class

    Public MustInherit Class Obiekt

        Friend Sesja As AdoSession

        Friend MustOverride Sub Wczytaj(ByVal r As DataRow)

        Friend Overridable Sub Zapisz(ByVal c As NpgsqlConnection)
            Throw New NotSupportedException("Stand-in zapisuje tylko kontrahentów i zapisy VAT.")
        End Sub

        ''' <summary>
        ''' Runs the SQL with the values as parameters @p0, @p1, ... and gives the first value.
        ''' </summary>
        Friend Shared Function Wykonaj(ByVal c As NpgsqlConnection, ByVal Sql As String, ByVal ParamArray Wartosci() As Object) As Object
            Using k As New NpgsqlCommand(Sql, c)
                For i As Integer = 0 To Wartosci.Length - 1
                    k.Parameters.AddWithValue("p" & i, If(Wartosci(i), DBNull.Value))
                Next
                Return k.ExecuteScalar()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' One of the host's collections: Item loads the first object that the filter (SQL) finds, and
    ''' throws when none does; AddNew makes a new one that the session's Save writes.
    ''' </summary>
    Public Class Kolekcja(Of T As {Obiekt, New})

        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Tabela As String

        Friend Sub New(ByVal Sesja As AdoSession, ByVal Tabela As String)
            Me.Sesja = Sesja
            Me.Tabela = Tabela
        End Sub

        Public Function Item(ByVal Filtr As String) As T
            Dim d As New DataTable
            Using c = Sesja.Login.Polacz(), a As New NpgsqlDataAdapter("SELECT * FROM " & Tabela & " WHERE " & Filtr, c)
                a.Fill(d)
            End Using
            If d.Rows.Count = 0 Then Throw New KeyNotFoundException("Nie znaleziono: " & Filtr)
            Dim o As New T With {.Sesja = Sesja}
            o.Wczytaj(d.Rows(0))
            Return o
        End Function

        Public Function AddNew() As T
            Dim o As New T With {.Sesja = Sesja}
            Sesja.Nowe.Add(o)
            Return o
        End Function

    End Class

    ''' <summary>
    ''' The items of a record (its elements, its attributes).
    ''' </summary>
    Public Class Pozycje(Of T As New)
        Inherits List(Of T)

        Public Function AddNew() As Object
            Dim o As New T
            Add(o)
            Return o
        End Function

    End Class

End Namespace

Namespace CDNHeal

    Public Class NumerNIP

        Public NIPKraj As String = ""
        Public NipE As String = ""

        ''' <summary>
        ''' 0 for an invalid NIP: the Polish checksum for PL or no prefix, a non-empty number for
        ''' other countries; 1 for a valid one.
        ''' </summary>
        Public Function SprawdzNIP(ByVal Kraj As String, ByVal NIP As String) As Integer
            If Kraj <> "" And Kraj.ToUpper <> "PL" Then Return If(NIP.Trim = "", 0, 1)
            If Not System.Text.RegularExpressions.Regex.IsMatch(NIP, "^[0-9]{10}$") Then Return 0
            Dim wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim suma As Integer = 0
            For i As Integer = 0 To 8
                suma += wagi(i) * Val(NIP(i))
            Next
            Return If(suma Mod 11 = Val(NIP(9)), 1, 0)
        End Function

        Friend Function Kopia() As NumerNIP
            Return MemberwiseClone()
        End Function

    End Class

    Public Class Adres

        Public Ulica As String = ""
        Public KodPocztowyZKreska As String = ""
        Public Miasto As String = ""
        Public Kraj As String = ""

        Friend Function Kopia() As Adres
            Return MemberwiseClone()
        End Function

    End Class

    Public Class Kontrahent
        Inherits CDNBase.Obiekt

        Public ID As Integer
        Public Akronim As String = ""
        Public NumerNIP As New NumerNIP
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public Adres As New Adres
        Public KrajISO As String = ""
        Public Export As Integer
        Public Finalny As Integer

        Public Property NipE As String
            Get
                Return NumerNIP.NipE
            End Get
            Set(ByVal value As String)
                NumerNIP.NipE = value
            End Set
        End Property

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            ID = r("knt_kntid")
            Akronim = r("knt_kod")
            NumerNIP.NipE = r("knt_nip") & ""
            NumerNIP.NIPKraj = r("knt_nipkraj") & ""
            Nazwa1 = r("knt_nazwa1") & ""
            Nazwa2 = r("knt_nazwa2") & ""
            Nazwa3 = r("knt_nazwa3") & ""
            Adres.Ulica = r("knt_ulica") & ""
            Adres.KodPocztowyZKreska = r("knt_kodpocztowy") & ""
            Adres.Miasto = r("knt_miasto") & ""
            Adres.Kraj = r("knt_kraj") & ""
            KrajISO = r("knt_krajiso") & ""
            Export = r("knt_export")
            Finalny = r("knt_finalny")
        End Sub

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            ID = Wykonaj(c, "INSERT INTO cdn.Kontrahenci (Knt_Kod, Knt_Nip, Knt_NipKraj, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Ulica, Knt_KodPocztowy, Knt_Miasto, Knt_Kraj, Knt_KrajISO, Knt_Export, Knt_Finalny) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12) RETURNING Knt_KntId",
                         Akronim, NumerNIP.NipE, NumerNIP.NIPKraj, Nazwa1, Nazwa2, Nazwa3, Adres.Ulica, Adres.KodPocztowyZKreska, Adres.Miasto, Adres.Kraj, KrajISO, Export, Finalny)
        End Sub

    End Class

    Public Class Waluta
        Inherits CDNBase.Obiekt

        Public Symbol As String

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            Symbol = r("wna_symbol")
        End Sub

    End Class

    Public Class FormaPlatnosci
        Inherits CDNBase.Obiekt

        Public ID As Integer
        Public Nazwa As String

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            ID = r("fpl_fplid")
            Nazwa = r("fpl_nazwa")
        End Sub

    End Class

End Namespace

Namespace CDNTwrb1

    Public Class DokAtrybutClass
        Public DeAID As Integer
        Public Wartosc As String
    End Class

End Namespace

Namespace CDNRVAT

    Public Class VATElement
        Public Flaga As Integer
        Public Stawka As Double
        Public Netto As Decimal
        Public VAT As Decimal
    End Class

    ''' <summary>
    ''' Only for Dodaj_Vat1, which nothing calls.
    ''' </summary>
    Public Class AtrybutVATClass
        Public DeAID As Integer
        Public WartoscTxt As String
    End Class

    ''' <summary>
    ''' A VAT record: its counterparty's data is copied onto it when Podmiot is set.
    ''' </summary>
    Public Class VATClass
        Inherits CDNBase.Obiekt

        Private _Podmiot As CDNHeal.Kontrahent
        Public PodNazwa As String = ""
        Public PodAdres As New CDNHeal.Adres
        Public KntNumerNIP As New CDNHeal.NumerNIP
        Public Dokument As String = ""
        Public Typ As Integer
        Public Rejestr As String = ""
        Public DataZap, DataOpe, DataWys, Termin As Date
        Public FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public WalutaDoVAT As CDNHeal.Waluta
        Public Korekta As Integer
        Public Export As Integer
        Public KodKrajuOSS As String = ""
        Public RazemNetto, RazemVAT As Decimal
        Public Atrybuty As New CDNBase.Pozycje(Of CDNTwrb1.DokAtrybutClass)
        Public Elementy As New CDNBase.Pozycje(Of VATElement)

        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return _Podmiot
            End Get
            Set(ByVal value As CDNHeal.Kontrahent)
                _Podmiot = value
                PodNazwa = value.Nazwa1 & value.Nazwa2 & value.Nazwa3
                PodAdres = value.Adres.Kopia()
                KntNumerNIP = value.NumerNIP.Kopia()
            End Set
        End Property

        ''' <summary>
        ''' Sums the elements into the record's totals.
        ''' </summary>
        Public Sub PrzeliczAgregatyOSS()
            RazemNetto = Elementy.Sum(Function(e) e.Netto)
            RazemVAT = Elementy.Sum(Function(e) e.VAT)
        End Sub

        ''' <summary>
        ''' "" when no saved record of the same register has the same document number, else
        ''' those records' numbers.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(ByVal Par1 As Integer) As String
            Dim d As New DataTable
            Using c = Sesja.Login.Polacz(), a As New NpgsqlDataAdapter("SELECT VaN_Dokument FROM cdn.VatNag WHERE VaN_Rejestr = @p0 AND VaN_Dokument = @p1", c)
                a.SelectCommand.Parameters.AddWithValue("p0", Rejestr)
                a.SelectCommand.Parameters.AddWithValue("p1", Dokument)
                a.Fill(d)
            End Using
            Return String.Join(", ", d.AsEnumerable.Select(Function(r) r(0).ToString))
        End Function

        Friend Overrides Sub Wczytaj(ByVal r As DataRow)
            Dokument = r("van_dokument")
            Rejestr = r("van_rejestr")
        End Sub

        Friend Overrides Sub Zapisz(ByVal c As NpgsqlConnection)
            PrzeliczAgregatyOSS()
            Dim id As Integer = Wykonaj(c, "INSERT INTO cdn.VatNag (VaN_Typ, VaN_Rejestr, VaN_Dokument, VaN_DataZap, VaN_DataOpe, VaN_DataWys, VaN_PodId, VaN_PodNazwa, VaN_PodNipKraj, VaN_PodNip, VaN_PodUlica, VaN_PodKodPocztowy, VaN_PodMiasto, VaN_PodKraj, VaN_FPlId, VaN_Waluta, VaN_Korekta, VaN_Export, VaN_KodKrajuOSS, VaN_RazemNetto, VaN_RazemVAT) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20) RETURNING VaN_VaNId",
                Typ, Rejestr, Dokument, DataZap, DataOpe, DataWys, _Podmiot?.ID, PodNazwa, KntNumerNIP.NIPKraj, KntNumerNIP.NipE, PodAdres.Ulica, PodAdres.KodPocztowyZKreska, PodAdres.Miasto, PodAdres.Kraj, FormaPlatnosci?.ID, If(WalutaDoVAT?.Symbol, "PLN"), Korekta, Export, KodKrajuOSS, RazemNetto, RazemVAT)
            For Each e As VATElement In Elementy
                Wykonaj(c, "INSERT INTO cdn.VatTab (VaT_VaNId, VaT_Flaga, VaT_Stawka, VaT_Netto, VaT_VAT) VALUES (@p0, @p1, @p2, @p3, @p4)", id, e.Flaga, e.Stawka, e.Netto, e.VAT)
            Next
            For Each a As CDNTwrb1.DokAtrybutClass In Atrybuty
                Wykonaj(c, "INSERT INTO cdn.DokAtrybuty (DAt_VaNId, DAt_DeAId, DAt_WartoscTxt) VALUES (@p0, @p1, @p2)", id, a.DeAID, a.Wartosc)
            Next
        End Sub

    End Class

End Namespace
