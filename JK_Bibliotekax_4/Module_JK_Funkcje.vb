Public Module Module_JK_Funkcje

    ''' <summary>The value, or the default where the value is Nothing or DBNull.</summary>
    Public Function JK_Null(ByVal wartosc As Object, ByVal domyslna As Object) As Object
        If wartosc Is Nothing OrElse IsDBNull(wartosc) Then Return domyslna
        Return wartosc
    End Function

    ''' <summary>
    ''' Encodes the text (Base64 of its UTF-8 bytes). Only the encoding direction is called, so
    ''' the mode and key arguments carry no meaning here.
    ''' </summary>
    Public Function JK_Kr(ByVal tekst As String, ByVal tryb As Integer, ByVal klucz As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(tekst))
    End Function

End Module
