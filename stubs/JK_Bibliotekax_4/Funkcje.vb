' Replaces the maker's library JK_Bibliotekax_4 (it can't be had): helper functions, the licence,
' messages, the status log and the progress window.

Public Module Module_JK_Funkcje

    ''' <summary>
    ''' The default for DBNull or Nothing, else the value.
    ''' </summary>
    Public Function JK_Null(ByVal Wartosc As Object, ByVal Domyslna As Object) As Object
        If Wartosc Is Nothing OrElse IsDBNull(Wartosc) Then Return Domyslna
        Return Wartosc
    End Function

    ''' <summary>
    ''' Where nothing is to be done.
    ''' </summary>
    Public Sub oo()
    End Sub

    ''' <summary>
    ''' Encodes a text (the only direction the program uses): its UTF-8 bytes, each XORed with the
    ''' key's bytes in turn, as Base64.
    ''' </summary>
    Public Function JK_Kr(ByVal Tekst As String, ByVal Koduj As Boolean, ByVal Klucz As String) As String
        Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(Tekst)
        Dim k() As Byte = System.Text.Encoding.UTF8.GetBytes(Klucz)
        For i As Integer = 0 To If(k.Length = 0, -1, b.Length - 1)
            b(i) = b(i) Xor k(i Mod k.Length)
        Next
        Return Convert.ToBase64String(b)
    End Function

    ''' <summary>
    ''' True opens a fresh status log for a run; False ends the run and leaves the log on screen.
    ''' </summary>
    Public Sub JK_Powiedz(ByVal Start As Boolean)
        If Start Then
            If Module_Form_Status.Form_Status IsNot Nothing Then Module_Form_Status.Form_Status.Dispose()
            Module_Form_Status.Form_Status = Nothing
            Module_Form_Status.Form_Status_Dodaj_Opis("#SStart: " & Now.ToString, False, "", False, False)
        Else
            Module_Form_Status.Form_Status_Dodaj_Opis("#SKoniec: " & Now.ToString, False, "", False, False)
            Module_Form_Status.Form_Status.Activate()
        End If
    End Sub

End Module

Public Module JK_Reduktor_Pamieci

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Module

''' <summary>
''' The licence. The replacement has no licence server to ask, so it always refuses: demo mode and
''' version 0.
''' </summary>
Public Module Module_JK_Licencja

    Public ReadOnly Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property _Licencja_WersjaNr As Integer
        Get
            Return 0
        End Get
    End Property

End Module

Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Biale
        Czerwone
        Zielone
    End Enum

    Public Enum _Ikona
        info
        warning
        [error]
    End Enum

    ''' <summary>
    ''' Highlights each of the form's buttons while the mouse is over it.
    ''' </summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(ByVal Forma As Control)
        For Each c As Control In Forma.Controls
            If TypeOf c Is Button Then
                AddHandler c.MouseEnter, Sub(s, e) CType(s, Button).BackColor = Color.LightSkyBlue
                AddHandler c.MouseLeave, Sub(s, e) CType(s, Button).ResetBackColor()
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(c)
        Next
    End Sub

End Module

Public Module Module_Komunikat

    ''' <summary>
    ''' A modal message in the given background colour with the given icon.
    ''' </summary>
    Public Sub JK_Komunikat(ByVal Tlo As _Tlo, ByVal Ikona As _Ikona, ByVal Tytul As String, ByVal Tekst As String)
        Using f As New Form With {.Text = Tytul, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MaximizeBox = False, .MinimizeBox = False}
            f.BackColor = {Color.White, Color.LightCoral, Color.LightGreen}(Tlo)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .BackColor = SystemColors.Control}
            Dim t As New FlowLayoutPanel With {.AutoSize = True, .Padding = New Padding(8)}
            t.Controls.Add(New PictureBox With {.Image = {SystemIcons.Information, SystemIcons.Warning, SystemIcons.Error}(Ikona).ToBitmap, .Size = New Size(32, 32)})
            t.Controls.Add(New Label With {.Text = Tekst, .AutoSize = True, .MaximumSize = New Size(400, 0)})
            t.Controls.Add(ok)
            f.Controls.Add(t)
            f.AcceptButton = ok
            f.ShowDialog()
        End Using
    End Sub

End Module

Public Module Module_Form_Status

    Public Form_Status As JK_Form_Status

    ''' <summary>
    ''' Adds a message to the status log, opening it where it is not open. A leading marker gives
    ''' the colour (#C error, #P notice, #S detail) and is not shown; "|" starts a new line. The
    ''' further arguments are the maker's; the replacement does not use them.
    ''' </summary>
    Public Sub Form_Status_Dodaj_Opis(ByVal Opis As String, ByVal Par2 As Boolean, ByVal Par3 As String, ByVal Par4 As Boolean, ByVal Par5 As Boolean)
        If Form_Status Is Nothing OrElse Form_Status.IsDisposed Then
            Form_Status = New JK_Form_Status
            Form_Status.Show()
        End If
        Dim kolor As Color = Color.Black
        Select Case Mid(Opis, 1, 2)
            Case "#C" : kolor = Color.Red
            Case "#P" : kolor = Color.Blue
            Case "#S" : kolor = Color.Gray
        End Select
        If kolor <> Color.Black Then Opis = Mid(Opis, 3)
        With Form_Status.RTB_Opis
            .SelectionStart = .TextLength
            .SelectionColor = kolor
            .AppendText(Opis.Replace("|", vbLf) & vbLf)
        End With
    End Sub

End Module

Public Module module_jk_progres

    Public Sub JK_Progres_Pokaz_Center_Form(ByVal Forma As Form, ByVal Progres As JK_Progress)
        Progres.Location = New Point(Forma.Left + (Forma.Width - Progres.Width) \ 2, Forma.Top + (Forma.Height - Progres.Height) \ 2)
        Progres.Show()
        Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(ByVal Progres As JK_Progress)
        Progres.Hide()
    End Sub

End Module
