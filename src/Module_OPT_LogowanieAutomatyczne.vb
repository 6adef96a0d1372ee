''' <summary>
''' The automatic login to the ERP host for the company database in use.
''' </summary>
Module Module_OPT_LogowanieAutomatyczne

    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>
    ''' Logs in with no prompt and sets JK_OPT_Login; on failure says why in the status log and
    ''' returns False. The modules are those the host's licence must hold.
    ''' </summary>
    Public Function JK_CDN_LogowanieAutomatyczne(ByVal Moduly As String, ByVal Forma As Object) As Boolean
        Try
            JK_OPT_Login = New CDNBase.Login(JK_Bibliotekax_4.Module_JK_Tabele.Connection_Baza.ConnectionString)
            Return True
        Catch ex As Exception
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd logowania do programu (" & Moduly & "): " & ex.Message, False, "", False, False)
            Return False
        End Try
    End Function

    Public Sub Wylogowanie()
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub

End Module
