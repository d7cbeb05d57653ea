Public Module JK_Module1

    ''' <summary>The program's settings, registered with their defaults when the main form starts.</summary>
    Public MyApp_Par_Dodatkowe As New Parametry_Dodatkowe

End Module

Public Class Parametr_Dodatkowy
    Public Nazwa As String
    Public Domyslna As String
    Public Opis As String
    Public Typ As Integer
    ' Where it is set, only these values are offered.
    Public Wartosci As String()
End Class

Public Class Parametry_Dodatkowe
    Inherits List(Of Parametr_Dodatkowy)

    Public Sub AddNew(ByVal nazwa As String, ByVal domyslna As String, Optional ByVal opis As String = "", Optional ByVal typ As Integer = 0, Optional ByVal wartosci As String() = Nothing)
        RemoveAll(Function(p) p.Nazwa = nazwa)
        Add(New Parametr_Dodatkowy With {.Nazwa = nazwa, .Domyslna = domyslna, .Opis = opis, .Typ = typ, .Wartosci = wartosci})
    End Sub

End Class
