' Replaces the text-file OLE DB provider (Microsoft.ACE.OLEDB.12.0 with "Text" properties), which
' Mono does not implement. Only the members that the program calls; the parsing is the VB
' runtime's TextFieldParser.

Imports System.Text.RegularExpressions

Namespace OleDb

    ''' <summary>
    ''' Data Source is the folder of the files; Extended Properties give HDR (Yes: the first line
    ''' holds the column names) and CharacterSet (a code page).
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Folder As String
        Friend ReadOnly Hdr As Boolean
        Friend ReadOnly Kodowanie As System.Text.Encoding = System.Text.Encoding.Default

        Public Sub New(ByVal ConnectionString As String)
            Folder = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Hdr = Regex.IsMatch(ConnectionString, "HDR=Yes", RegexOptions.IgnoreCase)
            Dim cs As Match = Regex.Match(ConnectionString, "CharacterSet=(\d+)", RegexOptions.IgnoreCase)
            If cs.Success Then Kodowanie = System.Text.Encoding.GetEncoding(CInt(cs.Groups(1).Value))
        End Sub

        Public Sub Open()
            If Not IO.Directory.Exists(Folder) Then Throw New IO.DirectoryNotFoundException("Nie ma folderu: " & Folder)
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend ReadOnly Sql As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal Sql As String, ByVal Connection As OleDbConnection)
            Me.Sql = Sql
            Me.Connection = Connection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' Fill runs "SELECT [TOP n] * FROM [file]": the file in the connection's folder, read as its
    ''' section in schema.ini there says (Format, and ColN=Name for column N, Col1 the first).
    ''' Every column is text, an empty field DBNull; undeclared columns are named F1, F2, ...
    ''' </summary>
    Public Class OleDbDataAdapter
        Implements IDisposable

        Private ReadOnly Command As OleDbCommand

        Public Sub New(ByVal Command As OleDbCommand)
            Me.Command = Command
        End Sub

        Public Function Fill(ByVal Tabela As DataTable) As Integer
            Dim z As Match = Regex.Match(Command.Sql, "^\s*SELECT\s+(TOP\s+(\d+)\s+)?\*\s+FROM\s+\[([^\]]+)\]\s*$", RegexOptions.IgnoreCase)
            If Not z.Success Then Throw New NotSupportedException("Nieobsługiwane zapytanie: " & Command.Sql)
            Dim plik As String = z.Groups(3).Value
            Dim limit As Integer = If(z.Groups(2).Success, CInt(z.Groups(2).Value), Integer.MaxValue)

            Dim nazwy As New Dictionary(Of Integer, String)
            Dim separator As String = ","
            Dim schema As String = IO.Path.Combine(Command.Connection.Folder, "schema.ini")
            If IO.File.Exists(schema) Then
                Dim sekcja As Boolean = False
                For Each linia As String In IO.File.ReadAllLines(schema)
                    If linia.StartsWith("[") Then
                        sekcja = String.Equals(linia.Trim, "[" & plik & "]", StringComparison.OrdinalIgnoreCase)
                    ElseIf sekcja Then
                        Dim k As Match = Regex.Match(linia, "^\s*Col(\d+)\s*=\s*(\S+)", RegexOptions.IgnoreCase)
                        Dim f As Match = Regex.Match(linia, "^\s*Format\s*=\s*(\w+)(?:\((.)\))?", RegexOptions.IgnoreCase)
                        If k.Success AndAlso CInt(k.Groups(1).Value) > 0 Then nazwy(CInt(k.Groups(1).Value)) = k.Groups(2).Value
                        If f.Success Then separator = If(f.Groups(1).Value.ToUpper = "TABDELIMITED", vbTab, If(f.Groups(2).Success, f.Groups(2).Value, ","))
                    End If
                Next
            End If

            Dim wiersze As Integer = 0
            Using p As New Microsoft.VisualBasic.FileIO.TextFieldParser(IO.Path.Combine(Command.Connection.Folder, plik), Command.Connection.Kodowanie)
                p.SetDelimiters(separator)
                p.HasFieldsEnclosedInQuotes = True
                If Command.Connection.Hdr AndAlso Not p.EndOfData Then
                    Dim naglowek() As String = p.ReadFields()
                    For i As Integer = 0 To naglowek.Length - 1
                        If Not nazwy.ContainsKey(i + 1) Then nazwy(i + 1) = naglowek(i)
                    Next
                End If
                Dim kolumny As Integer = If(nazwy.Count = 0, 0, nazwy.Keys.Max)
                While Not p.EndOfData AndAlso wiersze < limit
                    Dim pola() As String = p.ReadFields()
                    kolumny = Math.Max(kolumny, pola.Length)
                    For i As Integer = Tabela.Columns.Count + 1 To kolumny
                        Tabela.Columns.Add(If(nazwy.ContainsKey(i), nazwy(i), "F" & i), GetType(String))
                    Next
                    Dim r As DataRow = Tabela.NewRow
                    For i As Integer = 0 To pola.Length - 1
                        If pola(i) <> "" Then r(i) = pola(i)
                    Next
                    Tabela.Rows.Add(r)
                    wiersze += 1
                End While
            End Using
            Return wiersze
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
