' Replaces the maker's library JK_Bibliotekax_4 (it can't be had): the base form, the status log
' window and the progress window.

''' <summary>
''' The base form of the program's windows: the connection shown in SS_Gorny, the status line
''' TSL_Status in SS_Dolny, and the options button _Form_Opcje that opens the settings dialog.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Public WithEvents _Form_Opcje As New Button With {.Text = "Opcje", .Size = New Size(50, 11), .FlatStyle = FlatStyle.Flat, .Font = New Font("Arial", 6)}
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.SizingGrip = False, .Visible = False}
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True}

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

    Private Sub _Form_Opcje_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _Form_Opcje.Click
        JK_Module1.MyApp_Par_Dodatkowe.Pokaz(Me)
    End Sub

End Class

''' <summary>
''' The status log: one line a message, coloured by its marker.
''' </summary>
Public Class JK_Form_Status
    Inherits Form

    Public RTB_Opis As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}

    Public Sub New()
        Text = "Status"
        Size = New Size(600, 400)
        Controls.Add(RTB_Opis)
    End Sub

End Class

''' <summary>
''' The window shown while a file is read.
''' </summary>
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Text = "Proszę czekać..."
        ClientSize = New Size(260, 30)
        Controls.Add(New ProgressBar With {.Dock = DockStyle.Fill, .Style = ProgressBarStyle.Marquee})
    End Sub

End Class
