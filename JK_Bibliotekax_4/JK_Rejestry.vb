Public Module JK_Rejestry

    ' The program's own key under HKEY_CURRENT_USER\Software.
    Private ReadOnly Property Klucz As String
        Get
            Return "Software\" & Application.ProductName
        End Get
    End Property

    ''' <summary>Saves a setting. The last argument carries no meaning here.</summary>
    Public Sub Rejestr_Zapisz(ByVal nazwa As String, ByVal wartosc As Object, Optional ByVal tryb As Integer = 0)
        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz)
            k.SetValue(nazwa, CStr(wartosc & ""))
        End Using
    End Sub

    ''' <summary>A saved setting; one never saved reads as the default registered with AddNew.</summary>
    Public Function Rejestr_Odczytaj(ByVal nazwa As String, Optional ByVal tryb As Integer = 0) As String
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Klucz)
            Dim wartosc As Object = If(k Is Nothing, Nothing, k.GetValue(nazwa))
            If wartosc IsNot Nothing Then Return wartosc.ToString
        End Using
        Dim parametr = MyApp_Par_Dodatkowe.Find(Function(p) p.Nazwa = nazwa)
        Return If(parametr Is Nothing, "", parametr.Domyslna)
    End Function

End Module
