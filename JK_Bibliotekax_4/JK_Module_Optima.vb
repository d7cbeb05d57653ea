Public Module JK_Module_Optima

    ' The host's login and the session of the document being written.
    Public JK_OPT_Login As Object
    Public JK_OPT_Sesja As Object

    ' The host's company register: one value per company, its name holding its data folder.
    Public Const Klucz_Firmy As String = "Software\CDN\Firmy"

    ''' <summary>The registered companies: name and data folder.</summary>
    Public Function JK_OPT_Firmy() As Dictionary(Of String, String)
        Dim firmy As New Dictionary(Of String, String)
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Klucz_Firmy)
            If k IsNot Nothing Then
                For Each nazwa In k.GetValueNames
                    firmy(nazwa) = k.GetValue(nazwa).ToString
                Next
            End If
        End Using
        Return firmy
    End Function

    ''' <summary>
    ''' Lists in the form's ComboBox_Bazy_Wielofirmowosc the registered companies whose folder
    ''' exists, and selects the first. The last argument carries no meaning here.
    ''' </summary>
    Public Sub JK_OPT_Wielofirmowosc(ByVal forma As Form, ByVal tryb As Integer)
        Dim combo As ComboBox = forma.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
        combo.Items.Clear()
        For Each firma In JK_OPT_Firmy()
            If Directory.Exists(firma.Value) Then combo.Items.Add(firma.Key)
        Next
        If combo.Items.Count > 0 Then combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Logs into the company selected in the combo with the given modules. Tells the user and
    ''' returns False where no company is selected or the host refuses the login.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(ByVal moduly As String, ByVal combo As ComboBox, ByVal aplikacja As Object, ByRef login As Object) As Boolean
        If combo.SelectedIndex < 0 Then
            JK_Komunikat(_Tlo.Czerwony, _Ikona.Blad, "Błąd", "Nie wybrano firmy.")
            Return False
        End If
        Try
            login = aplikacja.Login(combo.Text, moduly)
            Return True
        Catch ex As Exception
            JK_Komunikat(_Tlo.Czerwony, _Ikona.Blad, "Błąd logowania", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Ends the current login.</summary>
    Public Sub Wylogowanie()
        JK_OPT_Sesja = Nothing
        JK_OPT_Login = Nothing
    End Sub

End Module
