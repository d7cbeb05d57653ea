Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Sprawdzac_Wersje As Boolean = False

    ''' <summary>
    ''' Working with the host, checks that its company register can be read and holds a company.
    ''' Sets the form's Tag to True, or tells the user and sets it to False. The other arguments
    ''' carry no meaning here.
    ''' </summary>
    Public Sub Ustal_Connection(ByVal forma As Form, ByVal p1 As Boolean, ByVal moduly As String, ByVal p2 As Boolean)
        If _Wspolpraca_Z_Optima AndAlso JK_Module_Optima.JK_OPT_Firmy.Count = 0 Then
            JK_Komunikat(_Tlo.Czerwony, _Ikona.Blad, "Błąd", "Nie znaleziono programu Optima: brak zarejestrowanych firm (HKEY_CURRENT_USER\" & JK_Module_Optima.Klucz_Firmy & ").")
            forma.Tag = False
        Else
            forma.Tag = True
        End If
    End Sub

End Module
