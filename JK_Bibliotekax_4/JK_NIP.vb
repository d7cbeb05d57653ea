Public Module JK_NIP

    ''' <summary>The country prefix of a tax ID (its two leading letters), or "" when it has none.</summary>
    Public Function JK_NIP_oddaj_Kraj(ByVal nip As String) As String
        Dim pom As String = (nip & "").Trim
        If pom.Length >= 2 AndAlso Char.IsLetter(pom(0)) AndAlso Char.IsLetter(pom(1)) Then Return pom.Substring(0, 2).ToUpper
        Return ""
    End Function

End Module
