' Replaces the maker's library JK_Bibliotekax_4 (it can't be had): the registered parameters, their
' settings dialog, and where their values are kept.

Public Module JK_Struktury

    ''' <summary>
    ''' The parameters that a program registers; the settings dialog edits them.
    ''' </summary>
    Public Class MyApp_Par_Dodatkowe_Class

        Public Class Par_Dodatkowy

            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                Tekst
                Tak_Nie
            End Enum

            Public Nazwa As String
            Public Domyslna As String
            Public Opis As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Wartosci() As String

        End Class

        Public Lista As New List(Of Par_Dodatkowy)

        Public Sub AddNew(ByVal Nazwa As String, ByVal Domyslna As String)
            AddNew(Nazwa, Domyslna, "", Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tekst)
        End Sub

        Public Sub AddNew(ByVal Nazwa As String, ByVal Domyslna As String, ByVal Opis As String, ByVal Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow, ByVal ParamArray Wartosci() As String)
            If Znajdz(Nazwa) IsNot Nothing Then Exit Sub
            Lista.Add(New Par_Dodatkowy With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Opis = Opis, .Typ = Typ, .Wartosci = Wartosci})
        End Sub

        Public Function Znajdz(ByVal Nazwa As String) As Par_Dodatkowy
            Return Lista.Find(Function(p) p.Nazwa = Nazwa)
        End Function

        ''' <summary>
        ''' The settings dialog: every parameter with its current value; OK stores them all.
        ''' Returns False when the user cancels.
        ''' </summary>
        Public Function Pokaz(Optional ByVal Wlasciciel As IWin32Window = Nothing) As Boolean
            Using f As New Form With {.Text = "Opcje", .FormBorderStyle = FormBorderStyle.FixedDialog, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen, .MaximizeBox = False, .MinimizeBox = False}
                Dim t As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
                Dim pola As New List(Of Control)
                For Each p As Par_Dodatkowy In Lista
                    Dim c As Control
                    Dim wartosc As String = JK_Rejestry.Rejestr_Odczytaj(p.Nazwa, False)
                    If p.Typ = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.Tak_Nie Then
                        Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                        cb.Items.AddRange(p.Wartosci)
                        cb.SelectedIndex = Array.IndexOf(p.Wartosci, wartosc)
                        c = cb
                    Else
                        c = New TextBox With {.Text = wartosc, .UseSystemPasswordChar = (p.Nazwa = "Hasło")}
                    End If
                    c.Name = p.Nazwa
                    c.Width = 250
                    t.Controls.Add(New Label With {.Text = p.Nazwa, .AutoSize = True, .Anchor = AnchorStyles.Left})
                    t.Controls.Add(c)
                    pola.Add(c)
                Next
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                Dim anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel}
                t.Controls.Add(ok)
                t.Controls.Add(anuluj)
                f.Controls.Add(t)
                f.AcceptButton = ok
                f.CancelButton = anuluj

                If f.ShowDialog(Wlasciciel) <> DialogResult.OK Then Return False
                For i As Integer = 0 To Lista.Count - 1
                    JK_Rejestry.Rejestr_Zapisz(Lista(i).Nazwa, pola(i).Text, False)
                Next
                Return True
            End Using
        End Function

    End Class

End Module

Public Module JK_Module1

    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

End Module

''' <summary>
''' The program's own key under HKEY_CURRENT_USER. The last argument of both calls is the maker's;
''' the replacement keeps every value in the one key.
''' </summary>
Public Module JK_Rejestry

    Private ReadOnly Klucz As String = "Software\JK\" & Application.ProductName

    Public Sub Rejestr_Zapisz(ByVal Nazwa As String, ByVal Wartosc As String, ByVal Par3 As Boolean)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\" & Klucz, Nazwa, Wartosc)
    End Sub

    ''' <summary>
    ''' The stored value; a registered parameter with no stored value reads as its default.
    ''' </summary>
    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Par2 As Boolean) As String
        Dim w As Object = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\" & Klucz, Nazwa, Nothing)
        If w IsNot Nothing Then Return w.ToString
        Dim p = JK_Module1.MyApp_Par_Dodatkowe.Znajdz(Nazwa)
        Return If(p Is Nothing, "", p.Domyslna)
    End Function

End Module
