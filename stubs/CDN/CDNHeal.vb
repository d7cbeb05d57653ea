' Stand-in for the host ERP's object API (namespace CDNHeal): the customer record.
Namespace CDNHeal

    ' As with the host's own API, the customer is an interface and KontrahentClass the record.
    Public Interface Kontrahent
        Property Akronim As String
        Property Nazwa1 As String
        Property Nazwa2 As String
        Property Nazwa3 As String
        Property NipE As String
        Property KrajISO As String
        ' 0 domestic, 1 export, 2 and 3 special offer (domestic, export).
        Property Export As Integer
        Property Finalny As Integer
        Property Adres As Adres
        Property Adres2 As String
        Property NumerNIP As NumerNIP
    End Interface

    Public Class KontrahentClass
        Inherits CDNBase.Obiekt
        Implements Kontrahent
        Public Property Akronim As String = "" Implements Kontrahent.Akronim
        Public Property Nazwa1 As String = "" Implements Kontrahent.Nazwa1
        Public Property Nazwa2 As String = "" Implements Kontrahent.Nazwa2
        Public Property Nazwa3 As String = "" Implements Kontrahent.Nazwa3
        Public Property NipE As String = "" Implements Kontrahent.NipE
        Public Property KrajISO As String = "" Implements Kontrahent.KrajISO
        Public Property Export As Integer Implements Kontrahent.Export
        Public Property Finalny As Integer Implements Kontrahent.Finalny
        Public Property Adres As New Adres Implements Kontrahent.Adres
        Public Property Adres2 As String = "" Implements Kontrahent.Adres2
        Public Property NumerNIP As New NumerNIP Implements Kontrahent.NumerNIP
    End Class

    Public Class Adres
        Public Ulica As String = ""
        Public Dodatkowe As String = ""
        Public KodPocztowyZKreska As String = ""
        Public Miasto As String = ""
    End Class

    Public Class NumerNIP
        Public NIPKraj As String = ""

        ''' <summary>
        ''' Non-zero where the tax ID is valid: a Polish one (country "" or "PL") must pass the NIP
        ''' checksum, another country's must not be empty.
        ''' </summary>
        Public Function SprawdzNIP(ByVal kraj As String, ByVal numer As String) As Integer
            If kraj <> "" AndAlso kraj.ToUpper <> "PL" Then Return If(numer.Trim <> "", 1, 0)
            If Not Text.RegularExpressions.Regex.IsMatch(numer, "^\d{10}$") Then Return 0
            Dim wagi = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim suma = Enumerable.Range(0, 9).Sum(Function(i) wagi(i) * Val(numer(i)))
            Return If(suma Mod 11 = Val(numer(9)), 1, 0)
        End Function
    End Class

End Namespace
