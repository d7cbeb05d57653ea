Public Module Module_JK_Licencja

    ' No licence can be had for this program, so it always runs as the demo version.
    Public Const _Czy_Wersja_Demo As Boolean = True

End Module
