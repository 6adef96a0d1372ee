' Replaces the maker's library JK_Bibliotekax_4 (it can't be had): NIP country prefixes and the EU
' member states.

Public Module JK_NIP

    ''' <summary>
    ''' The EU member states: code;Polish name;English name. Greece stands under EL and GR.
    ''' </summary>
    Private ReadOnly Kraje_UE() As String = {
        "AT;Austria;Austria", "BE;Belgia;Belgium", "BG;Bułgaria;Bulgaria", "HR;Chorwacja;Croatia",
        "CY;Cypr;Cyprus", "CZ;Czechy;Czechia", "DK;Dania;Denmark", "EE;Estonia;Estonia",
        "FI;Finlandia;Finland", "FR;Francja;France", "EL;Grecja;Greece", "GR;Grecja;Greece",
        "ES;Hiszpania;Spain", "NL;Holandia;Netherlands", "IE;Irlandia;Ireland", "LT;Litwa;Lithuania",
        "LU;Luksemburg;Luxembourg", "LV;Łotwa;Latvia", "MT;Malta;Malta", "DE;Niemcy;Germany",
        "PL;Polska;Poland", "PT;Portugalia;Portugal", "RO;Rumunia;Romania", "SK;Słowacja;Slovakia",
        "SI;Słowenia;Slovenia", "SE;Szwecja;Sweden", "HU;Węgry;Hungary", "IT;Włochy;Italy"}

    ''' <summary>
    ''' The NIP's two-letter country prefix, or "" when it has none.
    ''' </summary>
    Public Function JK_NIP_oddaj_Kraj(ByVal NIP As String) As String
        NIP = (NIP & "").Trim
        If NIP.Length >= 2 AndAlso Char.IsLetter(NIP(0)) AndAlso Char.IsLetter(NIP(1)) Then Return NIP.Substring(0, 2)
        Return ""
    End Function

    ''' <summary>
    ''' The Polish name of the EU member state with that code, "" for any other code.
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(ByVal Kod As String) As String
        For Each k As String In Kraje_UE
            If k.Split(";"c)(0) = (Kod & "").Trim.ToUpper Then Return k.Split(";"c)(1)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The code of the EU member state from its Polish or English name, case ignored; "" for any
    ''' other name.
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(ByVal Nazwa As String) As String
        For Each k As String In Kraje_UE
            Dim p() As String = k.Split(";"c)
            If String.Equals(p(1), (Nazwa & "").Trim, StringComparison.CurrentCultureIgnoreCase) OrElse String.Equals(p(2), (Nazwa & "").Trim, StringComparison.CurrentCultureIgnoreCase) Then Return p(0)
        Next
        Return ""
    End Function

End Module
