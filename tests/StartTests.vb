Imports JK_Bibliotekax_4

Public Class StartTests

    <Fact>
    Public Sub Start_listuje_zarejestrowana_firme()
        Dim okno1 = Okno
        ' Form1 is expected to leave True in its Tag once it has started against a registered
        ' company.
        Assert.Equal(True, okno1.Tag)
        Assert.Contains("Firma Testowa", Firmy_Po_Starcie)
    End Sub

    <Fact>
    Public Sub Bez_Optimy_uzytkownik_slyszy_o_tym_a_Tag_jest_False()
        Dim firmy = JK_OPT_Firmy()
        ' The companies are captured first and the register key is removed after that; False keeps
        ' a missing key from throwing.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Klucz_Firmy, False)
        Try
            Module_JK_Tabele._Wspolpraca_Z_Optima = True
            Dim forma As New Form
            Dim komunikat = Odpowiedz(Sub() Module_JK_Tabele.Ustal_Connection(forma, True, "KB;KP", True))
            Assert.Equal(False, forma.Tag)
            Assert.Contains("brak zarejestrowanych firm", komunikat)
        Finally
            For Each firma In firmy
                ' Re-registering restores each entry, and Zarejestruj leaves a company's existing
                ' firma.xml untouched.
                CDNBase.Firma.Zarejestruj(firma.Key, firma.Value)
            Next
        End Try
    End Sub

End Class
